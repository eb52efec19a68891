' Groups type-6 transactions into remittances, then runs the last operation-date checks on
' remittances before their files are generated. m_ProcessRemisePrelev walks the first-level groups
' returned by m_SetFirstRegroupment and passes one detail query per profile and issuing bank to
' m_MakeSecondLevelGroupmentPrelev. RunPreActionCplmnt and m_ProcessRmForGen both select
' remittances in status 2 or 3 and pass each one to m_LastCtrlBeforeSend. From the string it
' returns, they write a new remittance status and a history row. m_LastCtrlBeforeSend compares
' each transaction's OP_DATE with today plus a profile deadline and, following the
' CORRECT_DATE_OF_REM option, moves the date, flags the transaction or only reports it. The SQL
' text branches on DSN_FITYPE: value 2 produces Oracle-style syntax and the other values mostly
' produce SQL Server-style syntax.
Imports System.Runtime.InteropServices
Imports ADODB
Imports System.IO

Imports DTSCOMMONPAY
Imports Sage.fcs.Client
Imports System.Text

Imports SevenZip

Imports System.Data.SqlClient

Partial Public Class ImplCONSTITUTE
    Inherits BASE


#Region "Process on group of transactions"



    ''' <summary>
    ''' Vérification si toutes les données de préparation sont renseignées pour la majorité des 
    ''' transactions de paiement, de virement et prélèvement à la maille 'ligne'
    ''' </summary>
    ''' <param name="p_oCmd"></param>
    ''' <returns>True pour OK, False en cas d'erreur</returns>
    ''' <remarks></remarks>
    ''' <history>
    ''' </history>
    Private Function m_ProcessRemisePrelev(ByRef p_oCmd As ADODB.Command _
                                           , ByRef p_iCompteurRemise As Integer _
                                           , ByVal p_lngIdBatch As Long _
                                           , ByRef p_oRptFile As StreamWriter) As Boolean

        ' The result stays False unless the loop over every first-level group runs to its end; it
        ' turns True only after the recordset has been closed.
        m_ProcessRemisePrelev = False
        ' l_sbSQL holds the first-level grouping query, built once. l_sbSQL2 holds the detail
        ' query, rebuilt for each group the first query returns.
        Dim l_sbSQL As New Text.StringBuilder("", 1024)
        Dim l_sbSQL2 As New Text.StringBuilder("", 512)


        Dim l_rs As Recordset = Nothing
        Dim l_strTabEnv As String = ""

        Dim l_strIdprofil As String
        Dim l_strProformname As String
        Dim l_strBankemet As String

        Try

            ' Récupère les couples IDTRSVIR / ORGANIZATION_NAME
            l_strTabEnv = m_SetTabEnv("6", "", p_oCmd, p_lngIdBatch)

            ' SET de la première requête
            Me.m_SetFirstRegroupment("6", l_sbSQL, l_strTabEnv, p_lngIdBatch)
            ' l_strTabEnv is subquery text built by m_SetTabEnv for type 6 and this batch. The
            ' first-level query built around it must return the IDPROFIL, PROFORMNAME and BANKEMET
            ' columns read in the loop.
            p_oCmd.CommandText = l_sbSQL.ToString

            ' On lance la première requête
            l_rs = p_oCmd.Execute()

            ' Each pass builds and hands off one complete detail query, so p_iCompteurRemise may
            ' be advanced by every call to m_MakeSecondLevelGroupmentPrelev.
            While Not l_rs.EOF

                l_strIdprofil = l_rs.Fields("IDPROFIL").Value.ToString
                ' PROFORMNAME is trimmed because it is the key for the profile option lookup just
                ' below and is also passed on to the second-level grouping.
                l_strProformname = l_rs.Fields("PROFORMNAME").Value.ToString.Trim
                l_strBankemet = l_rs.Fields("BANKEMET").Value.ToString.Trim

                ' prusesequence defaults to YES when the profile does not define it. Only the
                ' exact text YES adds the SEQ column, because String.Compare is case-sensitive
                ' here.
                Dim l_useSequenceNumber As String = GetValueProfilEx(SERVICE_NAME, DSN_APP, l_strProformname, "prusesequence", "YES")
                l_sbSQL2.Append("select ")
                l_sbSQL2.Append("VIR.IDTRSVIR,")
                l_sbSQL2.Append("VIR.DONORDRE,")
                l_sbSQL2.Append("VIR.VIR_MODE,")
                l_sbSQL2.Append("VIR.PRESENTATION_AGENCE,")
                l_sbSQL2.Append("VIR.PAYE,")
                l_sbSQL2.Append("VIR.ACCT_FROM,")
                l_sbSQL2.Append("VIR.OP_DATE,")
                l_sbSQL2.Append("VIR.VAL_DATE,")
                l_sbSQL2.Append("VIR.MOTIF,")
                l_sbSQL2.Append("VIR.FINALITY,")
                l_sbSQL2.Append("VIR.CURRENCY_AMOUNT")
                If String.Compare(l_useSequenceNumber, "YES") = 0 Then
                    ' SEQ is 0 for rows without IDMANDAT; otherwise it is the rank computed by the
                    ' GroupPrelevByRank database function. For DSN_FITYPE 2 the function is called
                    ' without an owner prefix, and with dbo. for the other types.
                    If DSN_FITYPE = 2 Then
                        l_sbSQL2.Append(",CASE WHEN IDMANDAT IS NULL THEN 0 ELSE GroupPrelevByRank(VIR.IDTRSVIR) END AS SEQ")
                    Else
                        l_sbSQL2.Append(",CASE WHEN IDMANDAT IS NULL THEN 0 ELSE dbo.GroupPrelevByRank(VIR.IDTRSVIR) END AS SEQ")
                    End If
                End If

                ' VIR, CPTE and the TABENV derived table are joined with commas. Their join
                ' conditions are appended at the very end, after the entity, type, batch, profile
                ' and bank filters.
                l_sbSQL2.Append(" from VIR,CPTE,(")
                l_sbSQL2.Append(l_strTabEnv)
                l_sbSQL2.Append(") TABENV  where VIR.VPNAME='")
                l_sbSQL2.Append(Me.ENTITY_NAME)
                l_sbSQL2.Append("' and VIR.VIR_TYPE=6 ")


                ' An IDBATCH of 0 stands for unbatched transactions, so the filter becomes IS NULL
                ' instead of = 0.
                If p_lngIdBatch = 0 Then
                    l_sbSQL2.Append(" and VIR.IDBATCH IS NULL ")
                Else
                    l_sbSQL2.Append(" and VIR.IDBATCH = ")
                    l_sbSQL2.Append(p_lngIdBatch.ToString)
                End If

                ' Lance la création des remises 6
                l_sbSQL2.Append(" and VIR.IDPROFIL=")
                ' IDPROFIL is inserted unquoted, as read from the first query. BANKEMET is written
                ' as a Unicode literal with single quotes doubled, so a bank text O'B becomes
                ' N'O''B'.
                l_sbSQL2.Append(l_strIdprofil)
                l_sbSQL2.Append(" and VIR.BANKEMET=N'")
                l_sbSQL2.Append(l_strBankemet.Replace("'", "''"))
                l_sbSQL2.Append("' and CPTE.COMPTE = VIR.ACCT_FROM AND VIR.IDTRSVIR = TABENV.IDTRSVIR")

                ' The detail query is executed by m_MakeSecondLevelGroupmentPrelev, which also
                ' receives the profile name, the shared remittance counter by reference and the
                ' report file.
                m_MakeSecondLevelGroupmentPrelev(p_oCmd, l_strProformname, l_sbSQL2.ToString, p_iCompteurRemise, p_oRptFile)

                ' The builder is reused for every group; without this reset, the next group's
                ' query would be appended to the previous one.
                l_sbSQL2.Remove(0, l_sbSQL2.Length)

                l_rs.MoveNext()

            End While

            l_rs.Close()
            l_rs = Nothing

            m_ProcessRemisePrelev = True

        Catch ex As Exception
            ' Only the recordset is released through FreeDbContext. The command and connection
            ' belong to the caller, so Nothing and a transaction level of 0 are passed for them.
            FreeDbContext(l_rs, Nothing, Nothing, 0)
            ' WriteStackTrace is set on the first error, so only the first raised message carries
            ' the stack trace inside an HTML-style comment; later errors carry the message alone.
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[11008]" + ex.Message + "<!--" + ex.StackTrace + "-->")
            Else
                RaiseComException("[11008]" + ex.Message)
            End If
        Finally
            l_sbSQL = Nothing
            l_sbSQL2 = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Contrôle si la date d'opération du virement ou paiement n'est pas inférieur à 
    ''' la date de desk + la requeteme de délais
    ''' </summary>
    ''' <param name="p_strIdbatch"></param>
    ''' <param name="p_strVirType"></param>
    ''' <param name="p_objOption"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ''' <history></history>
    Public Function RunPreActionCplmnt(ByVal p_strIdbatch As String _
                                       , ByVal p_strVirType As String _
                                       , ByRef p_objOption As REQUESTDATA) As Boolean

        ' Returns True only when at least one remittance of the batch was moved to status 9. It
        ' stays False when none was, including when no remittance matched at all.
        RunPreActionCplmnt = False

        Dim l_oConnection As ADODB.Connection = New ADODB.Connection
        Dim l_oCmd As ADODB.Command = New ADODB.Command
        Dim l_sbSQL As New Text.StringBuilder("", 512)

        Dim l_rsRem As Recordset = Nothing
        Dim l_lngTransactionLevel As Integer = 0

        Try

            ' This method owns its connection and transaction, unlike the private helpers in this
            ' file, which run on a command passed in by their caller.
            InitCommand(l_oCmd, True)

            l_oConnection.CursorLocation = CursorLocationEnum.adUseClient

            ' Dirty reads are enabled only for DSN_FITYPE 1.
            If (DSN_FITYPE = 1) Then
                l_oConnection.IsolationLevel = IsolationLevelEnum.adXactReadUncommitted
            End If

            l_oConnection.Open(DSN_FI, "", "", -1)

            InitConnection(l_oConnection)

            l_oCmd.ActiveConnection = l_oConnection

            ' Every update and history insert below runs inside this transaction and is committed
            ' together at the end. The level is kept so FreeDbContext can deal with the open
            ' transaction on failure.
            l_lngTransactionLevel = l_oConnection.BeginTrans

            ' Both parameters are parsed as Long and printed back in invariant culture, so only
            ' plain digits reach the SQL. For example, " 0042" becomes "42", while non-numeric
            ' text throws and is raised as error 11023.
            Dim l_strIdbatch As String = Long.Parse(p_strIdbatch, Globalization.CultureInfo.InvariantCulture).ToString(Globalization.CultureInfo.InvariantCulture)
            Dim l_strVirType As String = Long.Parse(p_strVirType, Globalization.CultureInfo.InvariantCulture).ToString(Globalization.CultureInfo.InvariantCulture)

            ' Selects remittances in status 2 or 3 that hold at least one transaction of this
            ' batch, type and entity.
            l_sbSQL.Append("SELECT IDREMISE ")
            l_sbSQL.Append("FROM REMISE WHERE STATUS IN (2,3) ")
            l_sbSQL.Append("AND IDREMISE in (SELECT DISTINCT IDREMISE FROM VIR WHERE IDBATCH = ")
            l_sbSQL.Append(l_strIdbatch)
            l_sbSQL.Append(" AND VIR_TYPE = ")
            l_sbSQL.Append(l_strVirType)
            l_sbSQL.Append(" AND VPNAME = '")
            l_sbSQL.Append(Me.ENTITY_NAME)
            l_sbSQL.Append("')")

            l_oCmd.CommandText = l_sbSQL.ToString()
            l_sbSQL.Remove(0, l_sbSQL.Length)

            l_rsRem = l_oCmd.Execute()

            While Not l_rsRem.EOF

                ' A result of "0" comes back only when CORRECT_DATE_OF_REM is 0 and some
                ' transaction failed the date check; those transactions were already set to status
                ' 19. The remittance then gets status 9 and a history row, and any other result
                ' leaves it untouched. No report file is passed, so the check writes nothing to a
                ' report here.
                If String.Compare(m_LastCtrlBeforeSend(l_rsRem.Fields("IDREMISE").Value.ToString, l_strVirType, l_oCmd, p_objOption), "0") = 0 Then
                    RunPreActionCplmnt = True

                    l_sbSQL.Append(" UPDATE REMISE SET STATUS = 9 WHERE VPNAME = '")
                    l_sbSQL.Append(Me.ENTITY_NAME)
                    l_sbSQL.Append("' AND IDREMISE = ")
                    l_sbSQL.Append(l_rsRem.Fields("IDREMISE").Value.ToString)

                    l_oCmd.CommandText = l_sbSQL.ToString()
                    l_sbSQL.Remove(0, l_sbSQL.Length)

                    l_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

                    ' The history row stores status 9, the server time through the ODBC {fn now()}
                    ' escape, the user login and the full user name. The full name is quoted as
                    ' Unicode with apostrophes doubled.
                    l_sbSQL.Append("INSERT INTO STATUS_REMISE (IDREMISE,STATUS,STATUS_DATE,STATUS_VUNAME,STATUS_FULLVUNAME) VALUES (")
                    l_sbSQL.Append(l_rsRem.Fields("IDREMISE").Value.ToString)
                    l_sbSQL.Append(",9,")
                    l_sbSQL.Append("{fn now()}")
                    l_sbSQL.Append(",'")
                    l_sbSQL.Append(Me.USER_NAME)
                    l_sbSQL.Append("',")
                    l_sbSQL.Append("N'")
                    l_sbSQL.Append(Me.FULLUSER_NAME.Replace("'", "''"))
                    l_sbSQL.Append("')")

                    l_oCmd.CommandText = l_sbSQL.ToString()
                    l_sbSQL.Remove(0, l_sbSQL.Length)

                    l_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                End If

                l_rsRem.MoveNext()

            End While

            ' Commit is reached only after every candidate remittance has been checked, so a
            ' failure on any of them leaves none of this run's changes committed by this method.
            l_oConnection.CommitTrans()

            l_oCmd = Nothing
            l_oConnection.Close()
            l_oConnection = Nothing


        Catch ex As Exception
            ' FreeDbContext receives the recordset, the command, the connection and the
            ' transaction level returned by BeginTrans.
            FreeDbContext(l_rsRem, l_oCmd, l_oConnection, l_lngTransactionLevel)
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[11023]" + ex.Message + "<!--" + ex.StackTrace + "-->")
            Else
                RaiseComException("[11023]" + ex.Message)
            End If
        Finally
            l_sbSQL = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Contrôle l'idtcuments des virements et paiements juste avant génération du fichier
    ''' </summary>
    ''' <param name="p_strIdRemise"></param>
    ''' <param name="p_strVirType"></param>
    ''' <param name="p_oCmd"></param>
    ''' <param name="p_objOption"></param>
    ''' <param name="p_oRptFile">
    ''' Fichier de rapport dans lequel on voudrait rapportée les remises qui n'on pas passé les
    ''' controles de dates
    ''' </param>
    ''' <returns>
    ''' Chaîne vide si toutes les dates sont valides, sinon la valeur de l'option CORRECT_DATE_OF_REM
    ''' </returns>
    ''' <remarks></remarks>
    ''' <history>
    ''' 13-08-2008
    ''' </history>
    Private Function m_LastCtrlBeforeSend(ByVal p_strIdRemise As String _
                                           , ByVal p_strVirType As String _
                                           , ByRef p_oCmd As ADODB.Command _
                                           , ByRef p_objOption As REQUESTDATA _
                                           , Optional ByRef p_oRptFile As StreamWriter = Nothing) As String

        ' Returns an empty string when every transaction passes or when CORRECT_DATE_OF_REM is not
        ' 0, 1 or 2. Once any transaction fails, it returns that option value. The report element
        ' for the remittance wraps all checks whenever GEN_RPT is on and a report file is given.
        m_LastCtrlBeforeSend = ""
        Dim l_sbSQL As New Text.StringBuilder("", 512)
        Dim l_rs As Recordset = Nothing

        Dim l_strmindeadline As String = ""
        Dim l_arVirInfo As Array
        Dim l_iCptArray As Integer
        Dim l_strOp_Date As String
        Dim l_blnFound As Boolean = False
        Dim l_strProfilname As String = ""
        Dim l_strIdProfilOld As String = ""
        Dim l_strDeadline As String = ""
        Dim l_strUseSequence As String = ""

        If GEN_RPT AndAlso Not p_oRptFile Is Nothing Then p_oRptFile.Write("<trs idrm=""{0}"">", p_strIdRemise)

        ' Checks run only for option values 0, 1 and 2; any other value skips directly to closing
        ' the report element.
        If String.Compare(p_objOption.Item("CORRECT_DATE_OF_REM").ToString, "0") = 0 _
            OrElse String.Compare(p_objOption.Item("CORRECT_DATE_OF_REM").ToString, "1") = 0 _
            OrElse String.Compare(p_objOption.Item("CORRECT_DATE_OF_REM").ToString, "2") = 0 Then

            ' Reads the id and profile of every transaction of this remittance and type from
            ' DTSPAYVIR.
            l_sbSQL.Append("SELECT IDTRSVIR,IDPROFIL FROM DTSPAYVIR VIR WHERE VPNAME = '")
            l_sbSQL.Append(Me.ENTITY_NAME)
            l_sbSQL.Append("' AND IDREMISE = ")
            l_sbSQL.Append(p_strIdRemise)
            l_sbSQL.Append(" AND VIR_TYPE = ")
            l_sbSQL.Append(p_strVirType)
            p_oCmd.CommandText = l_sbSQL.ToString
            l_sbSQL.Remove(0, l_sbSQL.Length)

            l_rs = p_oCmd.Execute()

            If Not l_rs.EOF Then

                ' GetRows copies all rows into an array indexed (field, row): field 0 is IDTRSVIR
                ' and field 1 is IDPROFIL. The recordset is closed at once so the command can be
                ' reused for the per-transaction queries below.
                l_arVirInfo = l_rs.GetRows

                l_rs.Close()
                l_rs = Nothing
                ' GetLength(1) is the row count, so the loop makes one pass per transaction.
                For l_iCptArray = 0 To l_arVirInfo.GetLength(1) - 1

                    ' The flag is reset for each transaction, so a correction or status change
                    ' applies only to the row that failed.
                    l_blnFound = False

                    ' The profile name and deadline options are read again only when IDPROFIL
                    ' differs from the previous row. Consecutive rows of the same profile reuse
                    ' l_strDeadline and l_strUseSequence.
                    If String.Compare(l_strIdProfilOld, l_arVirInfo.GetValue(1, l_iCptArray).ToString) <> 0 Then
                        l_strIdProfilOld = l_arVirInfo.GetValue(1, l_iCptArray).ToString
                        'Lecture du profil
                        l_sbSQL.Append("select PROFORMNAME from DTSPAYPROFIL_PAY PROFIL_PAY WHERE IDPROFIL = ")
                        l_sbSQL.Append(l_arVirInfo.GetValue(1, l_iCptArray).ToString)
                        p_oCmd.CommandText = l_sbSQL.ToString
                        l_sbSQL.Remove(0, l_sbSQL.Length)

                        l_rs = p_oCmd.Execute()

                        ' If no profile row is found, l_strProfilname keeps its previous value,
                        ' which is empty on the first read.
                        If Not l_rs.EOF Then
                            l_strProfilname = l_rs.Fields("PROFORMNAME").Value.ToString
                        End If
                        l_rs.Close()
                        l_rs = Nothing
                        'Lecture du délais minimum 
                        If String.Compare(p_strVirType, "1") = 0 Then
                            l_strDeadline = GetValueProfilEx(SERVICE_NAME, DSN_APP, l_strProfilname, "Vtremittancedeadline", "")
                        ElseIf String.Compare(p_strVirType, "2") = 0 Then
                            l_strDeadline = GetValueProfilEx(SERVICE_NAME, DSN_APP, l_strProfilname, "Vdremittancedeadline", "")
                        ElseIf String.Compare(p_strVirType, "3") = 0 Then
                            l_strDeadline = GetValueProfilEx(SERVICE_NAME, DSN_APP, l_strProfilname, "Viremittancedeadline", "")
                        ElseIf String.Compare(p_strVirType, "4") = 0 Then
                            l_strDeadline = GetValueProfilEx(SERVICE_NAME, DSN_APP, l_strProfilname, "Vcremittancedeadline", "")
                        ElseIf String.Compare(p_strVirType, "5") = 0 Then
                            l_strDeadline = GetValueProfilEx(SERVICE_NAME, DSN_APP, l_strProfilname, "chqremittancedeadline", "")
                        ElseIf String.Compare(p_strVirType, "6") = 0 Then
                            l_strDeadline = GetValueProfilEx(SERVICE_NAME, DSN_APP, l_strProfilname, "prremittancedeadline", "")
                            l_strUseSequence = GetValueProfilEx(SERVICE_NAME, DSN_APP, l_strProfilname, "prusesequence", "YES")

                        End If

                    End If

                    ' An empty deadline turns the date check off for this transaction, so the
                    ' transaction neither fails nor is reported.
                    If Not String.IsNullOrEmpty(l_strDeadline) Then

                        ' The literal deadline SDD takes its day count from the sequence rank.
                        ' With prusesequence YES, rank 0 or 1 gives 5 days and any other rank
                        ' gives 2; without sequences it gives 1 day. Any other deadline text is
                        ' used directly as the day count in the SQL.
                        If String.Compare(l_strDeadline, "SDD") = 0 Then
                            If String.Compare(l_strUseSequence, "YES") = 0 Then
                                ' DSN_FITYPE 2 needs FROM DUAL and no owner prefix; the other
                                ' types call dbo.GroupPrelevByRank with a bare SELECT.
                                If DSN_FITYPE = 2 Then
                                    l_sbSQL.Append("SELECT GroupPrelevByRank(")
                                    l_sbSQL.Append(l_arVirInfo.GetValue(0, l_iCptArray).ToString)
                                    l_sbSQL.Append(") AS RANK FROM DUAL")
                                Else
                                    l_sbSQL.Append("select dbo.GroupPrelevByRank(")
                                    l_sbSQL.Append(l_arVirInfo.GetValue(0, l_iCptArray).ToString)
                                    l_sbSQL.Append(") AS RANK")
                                End If

                                p_oCmd.CommandText = l_sbSQL.ToString
                                l_sbSQL.Remove(0, l_sbSQL.Length)
                                l_rs = p_oCmd.Execute()
                                If CType(l_rs.Fields("RANK").Value, Integer) = 0 OrElse CType(l_rs.Fields("RANK").Value, Integer) = 1 Then
                                    l_strmindeadline = "5"
                                Else
                                    l_strmindeadline = "2"
                                End If
                                l_rs.Close()
                                l_rs = Nothing

                            Else
                                l_strmindeadline = "1"
                            End If
                        Else
                            l_strmindeadline = l_strDeadline
                        End If

                        ' DATA is 1 when OP_DATE falls on or after today's midnight plus
                        ' l_strmindeadline days, and 0 otherwise. Both trunc(SYSDATE) and the
                        ' float FLOOR cast drop the time of day before the days are added. With 5
                        ' days, a transaction dated exactly five days ahead passes and one dated
                        ' four days ahead fails.
                        l_sbSQL.Append("SELECT IDTRSVIR,REFERENCE,OP_DATE,AMOUNT,CURRENCY_AMOUNT,")
                        If DSN_FITYPE = 2 Then
                            l_sbSQL.Append("CASE WHEN OP_DATE ")
                            l_sbSQL.Append(" >= trunc(SYSDATE) + ")
                            l_sbSQL.Append(l_strmindeadline)
                            l_sbSQL.Append(" THEN 1 ELSE 0 END AS DATA")
                        Else
                            l_sbSQL.Append("CASE WHEN OP_DATE ")
                            l_sbSQL.Append(" >= CAST(FLOOR(CAST( getdate() AS float)) AS datetime) + ")
                            l_sbSQL.Append(l_strmindeadline)
                            l_sbSQL.Append(" THEN 1 ELSE 0 END AS DATA")
                        End If


                        l_sbSQL.Append(" FROM DTSPAYVIR VIR WHERE VPNAME='")
                        l_sbSQL.Append(Me.ENTITY_NAME)
                        l_sbSQL.Append("' AND IDTRSVIR = ")
                        l_sbSQL.Append(l_arVirInfo.GetValue(0, l_iCptArray).ToString)

                        p_oCmd.CommandText = l_sbSQL.ToString
                        l_sbSQL.Remove(0, l_sbSQL.Length)

                        l_rs = p_oCmd.Execute()

                        ' If the transaction row is not found for this entity, it is treated as
                        ' passing.
                        If Not l_rs.EOF Then

                            ' A failing transaction sets both the return value and l_blnFound. A
                            ' report line is written only when GEN_RPT is on and a report file was
                            ' passed.
                            If CType(l_rs.Fields("DATA").Value, Integer) <> 1 Then

                                m_LastCtrlBeforeSend = p_objOption.Item("CORRECT_DATE_OF_REM").ToString
                                l_blnFound = True
                                If GEN_RPT AndAlso Not p_oRptFile Is Nothing Then
                                    ' Récupération du format date suivant la locale pour le rapport d'erreur
                                    If GetThreadLocale() = 1033 Then
                                        l_strOp_Date = CType(l_rs.Fields("OP_DATE").Value, Date).ToString("MM/dd/yyyy")
                                    Else
                                        l_strOp_Date = CType(l_rs.Fields("OP_DATE").Value, Date).ToString("dd/MM/yyyy")
                                    End If
                                    ' Option 1 reports the row as a cdrm element and option 2 as a
                                    ' row element; option 0 writes no line. The reference is
                                    ' wrapped in CDATA, and AMOUNT is rounded to three decimals
                                    ' before FormatISOAmount formats it for the currency.
                                    If String.Compare(p_objOption.Item("CORRECT_DATE_OF_REM").ToString, "1") = 0 Then
                                        p_oRptFile.Write("<cdrm><id>{0}</id><ref><![CDATA[{1}]]></ref><date>{2}</date><a>{3}</a><c>{4}</c></cdrm>" _
                                                          , l_rs.Fields("IDTRSVIR").Value.ToString _
                                                          , l_rs.Fields("REFERENCE").Value.ToString _
                                                          , l_strOp_Date _
                                                          , FormatISOAmount(l_rs.Fields("CURRENCY_AMOUNT").Value.ToString, Math.Round(AmountToDbl(l_rs.Fields("AMOUNT").Value.ToString), 3)) _
                                                          , l_rs.Fields("CURRENCY_AMOUNT").Value.ToString)

                                    ElseIf String.Compare(p_objOption.Item("CORRECT_DATE_OF_REM").ToString, "2") = 0 Then
                                        p_oRptFile.Write("<row><id>{0}</id><ref><![CDATA[{1}]]></ref><date>{2}</date><a>{3}</a><c>{4}</c></row>" _
                                                          , l_rs.Fields("IDTRSVIR").Value.ToString _
                                                          , l_rs.Fields("REFERENCE").Value.ToString _
                                                          , l_strOp_Date _
                                                          , FormatISOAmount(l_rs.Fields("CURRENCY_AMOUNT").Value.ToString, Math.Round(AmountToDbl(l_rs.Fields("AMOUNT").Value.ToString), 3)) _
                                                          , l_rs.Fields("CURRENCY_AMOUNT").Value.ToString)
                                    End If
                                End If
                            End If
                        End If
                        l_rs.Close()
                        l_rs = Nothing

                        If l_blnFound = True Then
                            ' Option 1 first inserts a history row with status 6 and IDCAUSE 10,
                            ' copying the current OP_DATE through INSERT ... SELECT, and only then
                            ' overwrites the date. Swapping the two statements would store the new
                            ' date in the history instead of the old one.
                            If String.Compare(p_objOption.Item("CORRECT_DATE_OF_REM").ToString, "1") = 0 Then
                                'Keep the status history with the former operation date

                                l_sbSQL.Append("insert into DTSPAYSTATUS_VIR (IDTRSVIR,STATUS,STATUS_DATE,STATUS_VUNAME,STATUS_FULLVUNAME,IDCAUSE, OP_DATE) ")
                                l_sbSQL.Append(" select ")
                                l_sbSQL.Append(l_arVirInfo.GetValue(0, l_iCptArray).ToString)
                                l_sbSQL.Append(",6,{fn now()}")
                                l_sbSQL.Append(",'")
                                l_sbSQL.Append(Me.USER_NAME)
                                l_sbSQL.Append("'")
                                l_sbSQL.Append(",N'")
                                l_sbSQL.Append(Me.FULLUSER_NAME.Replace("'", "''"))
                                l_sbSQL.Append("',10,VIR.OP_DATE FROM DTSPAYVIR VIR WHERE IDTRSVIR = ")
                                l_sbSQL.Append(l_arVirInfo.GetValue(0, l_iCptArray).ToString)
                                l_sbSQL.Append(" AND VPNAME = '")
                                l_sbSQL.Append(Me.ENTITY_NAME)
                                l_sbSQL.Append("'")

                                p_oCmd.CommandText = l_sbSQL.ToString
                                l_sbSQL.Remove(0, l_sbSQL.Length)

                                p_oCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)

                                'Update the operation date with current date + deadline
                                If DSN_FITYPE = 2 Then

                                    l_sbSQL.Append("UPDATE VIR SET OP_DATE = trunc(SYSDATE) + ")
                                    l_sbSQL.Append(l_strmindeadline)
                                    l_sbSQL.Append(" WHERE IDTRSVIR = ")
                                    l_sbSQL.Append(l_arVirInfo.GetValue(0, l_iCptArray).ToString)
                                    l_sbSQL.Append(" AND VPNAME = '")
                                    l_sbSQL.Append(Me.ENTITY_NAME)
                                    l_sbSQL.Append("'")
                                Else
                                    l_sbSQL.Append("UPDATE VIR SET OP_DATE = CAST(FLOOR(CAST( getdate() AS float)) AS datetime) + ")
                                    l_sbSQL.Append(l_strmindeadline)
                                    l_sbSQL.Append(" WHERE IDTRSVIR = ")
                                    l_sbSQL.Append(l_arVirInfo.GetValue(0, l_iCptArray).ToString)
                                    l_sbSQL.Append(" AND VPNAME = '")
                                    l_sbSQL.Append(Me.ENTITY_NAME)
                                    l_sbSQL.Append("'")

                                End If

                                p_oCmd.CommandText = l_sbSQL.ToString
                                l_sbSQL.Remove(0, l_sbSQL.Length)

                                p_oCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)

                            ElseIf String.Compare(p_objOption.Item("CORRECT_DATE_OF_REM").ToString, "0") = 0 Then
                                'Set the transfer to error status
                                l_sbSQL.Append("UPDATE DTSPAYVIR SET STATUS = 19 WHERE IDTRSVIR = ")
                                l_sbSQL.Append(l_arVirInfo.GetValue(0, l_iCptArray).ToString)
                                l_sbSQL.Append(" AND VPNAME = '")
                                l_sbSQL.Append(Me.ENTITY_NAME)
                                l_sbSQL.Append("'")

                                p_oCmd.CommandText = l_sbSQL.ToString
                                l_sbSQL.Remove(0, l_sbSQL.Length)

                                p_oCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)

                                l_sbSQL.Append("insert into DTSPAYSTATUS_VIR (IDTRSVIR,STATUS,STATUS_DATE,STATUS_VUNAME,STATUS_FULLVUNAME,IDCAUSE) ")
                                l_sbSQL.Append(" values ( ")
                                l_sbSQL.Append(l_arVirInfo.GetValue(0, l_iCptArray).ToString)
                                l_sbSQL.Append(",19,{fn now()}")
                                l_sbSQL.Append(",'")
                                l_sbSQL.Append(Me.USER_NAME)
                                l_sbSQL.Append("'")
                                l_sbSQL.Append(",N'")
                                l_sbSQL.Append(Me.FULLUSER_NAME.Replace("'", "''"))
                                l_sbSQL.Append("',6)")
                                p_oCmd.CommandText = l_sbSQL.ToString
                                l_sbSQL.Remove(0, l_sbSQL.Length)

                                p_oCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)

                            ElseIf String.Compare(p_objOption.Item("CORRECT_DATE_OF_REM").ToString, "2") = 0 Then

                                l_sbSQL.Append("UPDATE DTSPAYVIR SET STATUS = 13 WHERE IDTRSVIR = ")
                                l_sbSQL.Append(l_arVirInfo.GetValue(0, l_iCptArray).ToString)
                                l_sbSQL.Append(" AND VPNAME = '")
                                l_sbSQL.Append(Me.ENTITY_NAME)
                                l_sbSQL.Append("'")

                                p_oCmd.CommandText = l_sbSQL.ToString
                                l_sbSQL.Remove(0, l_sbSQL.Length)

                                p_oCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)

                                l_sbSQL.Append("insert into DTSPAYSTATUS_VIR (IDTRSVIR,STATUS,STATUS_DATE,STATUS_VUNAME,STATUS_FULLVUNAME,IDCAUSE) ")
                                l_sbSQL.Append(" values ( ")
                                l_sbSQL.Append(l_arVirInfo.GetValue(0, l_iCptArray).ToString)
                                l_sbSQL.Append(",13,{fn now()}")
                                l_sbSQL.Append(",'")
                                l_sbSQL.Append(Me.USER_NAME)
                                l_sbSQL.Append("'")
                                l_sbSQL.Append(",N'")
                                l_sbSQL.Append(Me.FULLUSER_NAME.Replace("'", "''"))
                                l_sbSQL.Append("',6)")
                                p_oCmd.CommandText = l_sbSQL.ToString
                                l_sbSQL.Remove(0, l_sbSQL.Length)

                                p_oCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)

                            End If

                        End If
                    End If

                Next l_iCptArray

            Else
                ' No transaction of this type was found in the remittance, so there is nothing to
                ' check and the result stays empty.
                l_rs.Close()
                l_rs = Nothing
            End If

        End If

        ' Closes the per-remittance report element opened at the start, even when no check ran.
        If GEN_RPT AndAlso Not p_oRptFile Is Nothing Then p_oRptFile.Write("</trs>")

        l_sbSQL = Nothing

    End Function

    ''' <summary>
    ''' Selects unbatched remittances of one transaction type that are due for generation and runs
    ''' m_LastCtrlBeforeSend on each. Each remittance is then moved to a status derived from the
    ''' check result, with a history row. All of this works on the caller's command and transaction;
    ''' no connection is opened and nothing is committed here.
    ''' </summary>
    Private Sub m_ProcessRmForGen(ByRef p_oCmd As ADODB.Command _
                                  , ByVal p_strVirType As String _
                                  , ByRef p_objOption As REQUESTDATA)


        Dim l_sbSQL As New Text.StringBuilder("", 512)
        Dim l_rs As Recordset = Nothing

        Dim l_strRemittanceStatus As String = ""
        Dim l_strRemittanceCeckResult As String = ""

        Try
            'Check if the file filled the req dynamic information
            ' Filter: take care of genarator params 
            ' and get only remittance ready at desk date - day before generation 
            ' according to cat dynm validity regarding

            l_sbSQL.Append("SELECT VIR.IDREMISE ")
            ' Candidate remittances are in status 2 or 3 and hold transactions of this type and
            ' entity with no IDBATCH. Each such transaction's category must also be of this type
            ' for this entity.
            l_sbSQL.Append("FROM DTSPAYVIR VIR,DTSPAYCAT_TRANS_PAY CAT_TRANS_PAY,DTSPAYREMISE REMISE ")
            l_sbSQL.Append("WHERE REMISE.STATUS IN (2,3) AND REMISE.IDREMISE = VIR.IDREMISE ")
            l_sbSQL.Append(" AND VIR.VIR_TYPE = ")
            l_sbSQL.Append(p_strVirType)
            l_sbSQL.Append(" AND VIR.VPNAME = '")
            l_sbSQL.Append(Me.ENTITY_NAME)
            l_sbSQL.Append("' AND VIR.IDCAT = CAT_TRANS_PAY.IDCAT")
            l_sbSQL.Append(" AND CAT_TRANS_PAY.TYPETRANS = ")
            l_sbSQL.Append(p_strVirType)
            l_sbSQL.Append(" AND CAT_TRANS_PAY.VPNAME = '")
            l_sbSQL.Append(Me.ENTITY_NAME)
            l_sbSQL.Append("' AND  VIR.IDBATCH IS NULL ")


            ' Remittances listed in DTSPAYTRSWITHRMVAL for this entity and type are excluded.
            l_sbSQL.Append("AND VIR.IDREMISE not in (")
            l_sbSQL.Append(" SELECT TRSWITHRMVAL.IDREMISE FROM DTSPAYTRSWITHRMVAL TRSWITHRMVAL WHERE ")
            l_sbSQL.Append(" TRSWITHRMVAL.VPNAME = '")
            l_sbSQL.Append(Me.ENTITY_NAME)
            l_sbSQL.Append("'")

            l_sbSQL.Append(" AND TRSWITHRMVAL.VIR_TYPE = ")
            l_sbSQL.Append(p_strVirType)
            l_sbSQL.Append(")")

            ' A category without DAYBEFOREEXECGEN is always due. Otherwise a transaction is due
            ' once the current time reaches OP_DATE minus that many days: with OP_DATE at midnight
            ' and a value of 3, it qualifies from midnight three days earlier. Only the
            ' current-time function differs between DSN_FITYPE 2, 3 and the others. GROUP BY
            ' yields each remittance once, as soon as any of its transactions is due.
            If DSN_FITYPE = 2 Then
                l_sbSQL.Append(" AND CASE WHEN CAT_TRANS_PAY.DAYBEFOREEXECGEN IS NULL THEN 1 WHEN SYSDATE >= VIR.OP_DATE - CAT_TRANS_PAY.DAYBEFOREEXECGEN THEN 1 ELSE 0 END = 1 GROUP BY VIR.IDREMISE")
            ElseIf DSN_FITYPE = 3 Then
                l_sbSQL.Append(" AND CASE WHEN CAT_TRANS_PAY.DAYBEFOREEXECGEN IS NULL THEN 1 WHEN CURRENT_TIMESTAMP >= VIR.OP_DATE - CAT_TRANS_PAY.DAYBEFOREEXECGEN THEN 1 ELSE 0 END = 1 GROUP BY VIR.IDREMISE")
            Else
                l_sbSQL.Append(" AND CASE WHEN CAT_TRANS_PAY.DAYBEFOREEXECGEN IS NULL THEN 1 WHEN GetDate() >= VIR.OP_DATE - CAT_TRANS_PAY.DAYBEFOREEXECGEN THEN 1 ELSE 0 END = 1 GROUP BY VIR.IDREMISE")
            End If

            p_oCmd.CommandText = l_sbSQL.ToString
            l_sbSQL.Remove(0, l_sbSQL.Length)

            l_rs = p_oCmd.Execute()

            While Not l_rs.EOF

                ' No report file is passed, so the check writes no report output here.
                l_strRemittanceCeckResult = m_LastCtrlBeforeSend(l_rs.Fields("IDREMISE").Value.ToString, p_strVirType, p_oCmd, p_objOption)

                ' The check only returns an empty string, "0", "1" or "2", so one branch always
                ' sets the status. Valid dates, or dates corrected under option 1, give 7; option
                ' 0 failures give 9; option 2 failures give 6.
                If String.IsNullOrEmpty(l_strRemittanceCeckResult) OrElse String.Compare(l_strRemittanceCeckResult, "1") = 0 Then
                    l_strRemittanceStatus = "7"
                ElseIf String.Compare(l_strRemittanceCeckResult, "0") = 0 Then
                    l_strRemittanceStatus = "9"
                ElseIf String.Compare(l_strRemittanceCeckResult, "2") = 0 Then
                    l_strRemittanceStatus = "6"
                End If

                ' The status update and its history row are written per remittance, with the same
                ' {fn now()} timestamp and user fields as the other history inserts.
                l_sbSQL.Append(" UPDATE DTSPAYREMISE SET STATUS = ")
                l_sbSQL.Append(l_strRemittanceStatus)
                l_sbSQL.Append(" WHERE VPNAME = '")
                l_sbSQL.Append(Me.ENTITY_NAME)
                l_sbSQL.Append("' AND IDREMISE = ")
                l_sbSQL.Append(l_rs.Fields("IDREMISE").Value.ToString)

                p_oCmd.CommandText = l_sbSQL.ToString
                l_sbSQL.Remove(0, l_sbSQL.Length)

                p_oCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)

                l_sbSQL.Append("INSERT INTO DTSPAYSTATUS_REMISE (IDREMISE,STATUS,STATUS_DATE,STATUS_VUNAME,STATUS_FULLVUNAME) VALUES (")
                l_sbSQL.Append(l_rs.Fields("IDREMISE").Value.ToString)
                l_sbSQL.Append(",")
                l_sbSQL.Append(l_strRemittanceStatus)
                l_sbSQL.Append(",{fn now()},'")
                l_sbSQL.Append(Me.USER_NAME)
                l_sbSQL.Append("',N'")
                l_sbSQL.Append(Me.FULLUSER_NAME.Replace("'", "''"))
                l_sbSQL.Append("')")

                p_oCmd.CommandText = l_sbSQL.ToString
                l_sbSQL.Remove(0, l_sbSQL.Length)

                p_oCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)
                l_rs.MoveNext()
            End While
            l_rs.Close()
            l_rs = Nothing
        Catch ex As Exception
            ' Only the recordset is released here; the command and its connection stay with the
            ' caller.
            FreeDbContext(l_rs, Nothing, Nothing, 0)
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[11021]" + ex.Message + "<!--" + ex.StackTrace + "-->")
            Else
                RaiseComException("[11021]" + ex.Message)
            End If
        Finally
            l_sbSQL = Nothing
            l_strRemittanceStatus = Nothing
            l_strRemittanceCeckResult = Nothing
        End Try
    End Sub
#End Region

End Class
