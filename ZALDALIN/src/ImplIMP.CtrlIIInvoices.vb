' Checks the invoice detail lines staged in a temporary table for one transfer and, when every
' check passes, copies them into the matching final table. The transfer type picks the table pair
' and which columns are checked and written, and types other than the four listed skip all work.
' Each failed check calls m_GenXmlRptRejet with a rejection key, sets p_blnSuccess to False and
' leaves at once. Profile values read through GetValueProfilEx set the allowed lengths and whether
' the XML types, date and amount are required. Insert statements are gathered during the row loop
' and run only at the end.
Imports ADODB

Public Class ImplIMP
    Inherits BASE

    ''' <summary>
    ''' p_blnSuccess is only ever set to False here, so the caller must set it beforehand. Rows are
    ''' read using the IDTRSVIR value in p_hashVal, but they are written with p_lngIdTrsVir.
    ''' </summary>
    Private Sub m_CtrlII_invoices(ByRef p_hashProfilVar As Hashtable, ByRef p_hashVal As Hashtable, ByRef p_oCmd As Command, ByRef p_blnSuccess As Boolean, ByRef p_hwdRjFile As System.IO.StreamWriter, ByVal p_i As Integer, ByVal p_lngIdBatch As Long, ByVal p_strVirType As String, ByVal p_strProfilName As String, ByVal p_lngIdTrsVir As Long)
        Dim rsMulTaux As Recordset = Nothing
        Dim nBRFact As Integer
        Dim i As Integer, intLenLibInfo As Integer, intLenLibelle As Integer, intLenRefInt As Integer, intLenRefBenef As Integer
        Dim strTypeFact As String, strSigne As String, strDateFact As String, strMontant As String, strUrl As String, strTypeXml As String
        Dim strSQL As New System.Text.StringBuilder("", 4096)
        ' mntInvoice starts at zero, because Nothing is zero for Decimal. The array stays Nothing
        ' until the first row resizes it.
        Dim tbsqlInsertFactPay() As String = Nothing, mntInvoice As Decimal = Nothing
        Dim strTableAbonnement As String, strTableAbonnement_TMP As String
        Try
            ' String.Compare is case-sensitive here, so "OP" does not select the ORDERPAYFACT
            ' pair. Any value other than "op", including unlisted types, falls to the
            ' DTSPAYFACT_VIRCOM tables.
            If String.Compare(p_strVirType, "op") = 0 Then
                strTableAbonnement = "ORDERPAYFACT"
                strTableAbonnement_TMP = "ORDERPAYFACT_TMP"
            Else
                strTableAbonnement = "DTSPAYFACT_VIRCOM"
                strTableAbonnement_TMP = "DTSPAYFACT_VIRCOM_TMP"
            End If
            ' Any other transfer type skips every check and insert and returns with p_blnSuccess
            ' unchanged.
            If String.Compare(p_strVirType, "vts") = 0 OrElse String.Compare(p_strVirType, "vdom") = 0 OrElse String.Compare(p_strVirType, "vint") = 0 OrElse String.Compare(p_strVirType, "op") = 0 Then
                'Ctrl existance
                strSQL.Append("SELECT count(*) AS CN FROM ")
                strSQL.Append(strTableAbonnement_TMP)
                strSQL.Append(" WHERE IDTRSVIR = ")
                strSQL.Append(p_hashVal.Item("IDTRSVIR").ToString) 'Check existance
                p_oCmd.CommandText = strSQL.ToString
                rsMulTaux = p_oCmd.Execute
                strSQL.Remove(0, strSQL.Length)
                ' The count is taken in a separate query before the rows are loaded, so it can be
                ' compared with the NBR_FACTURE value sent in the transfer.
                nBRFact = CType(rsMulTaux.Fields("CN").Value, Integer)
                rsMulTaux.Close()
                rsMulTaux = Nothing

                'Load subvirments
                strSQL.Append("SELECT * FROM ") 'Ctrl détail facture
                strSQL.Append(strTableAbonnement_TMP)
                strSQL.Append(" WHERE IDTRSVIR = ")
                strSQL.Append(p_hashVal.Item("IDTRSVIR").ToString) 'Check existance
                p_oCmd.CommandText = strSQL.ToString
                rsMulTaux = p_oCmd.Execute
                strSQL.Remove(0, strSQL.Length)
                ' A transfer with no staged lines is rejected before NBR_FACTURE is looked at.
                If rsMulTaux.EOF Then
                    'Absence détail facture
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_DETA_FACT_NR", "", p_hwdRjFile, p_strVirType)
                    p_blnSuccess = False
                    Exit Sub
                End If
                If String.IsNullOrEmpty(p_hashVal.Item("NBR_FACTURE").ToString) Then 'Ctrl existance
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_NOMBRE_DE_FAC", "", p_hwdRjFile, p_strVirType)
                    p_blnSuccess = False
                    Exit Sub
                End If
                If Not IsValidNumber(p_hashVal.Item("NBR_FACTURE").ToString) Then 'Ctrl format
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_NOMBRE_DE_FACT", "", p_hwdRjFile, p_strVirType)
                    p_blnSuccess = False
                    Exit Sub
                End If
                ' NBR_FACTURE is checked in three steps (present, numeric, equal to the staged
                ' count), and each step has its own rejection key. For example, a declared 3
                ' against 2 staged lines is rejected with IDS_NOMBRE_DE_FACTU.
                If CType(p_hashVal.Item("NBR_FACTURE").ToString, Integer) <> nBRFact Then 'comparaison nombre de facture indiqué et nombre de facture envoyé
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_NOMBRE_DE_FACTU", "", p_hwdRjFile, p_strVirType)
                    p_blnSuccess = False
                    Exit Sub
                End If
                ' i is both the index of the insert array and, plus one, the NUMLIGFACT written
                ' for each line. Lines are therefore numbered from 1 in the order the recordset
                ' returns them.
                i = 0 'i sert pour l'exécution du tableau des requêtes à la fin
                While Not rsMulTaux.EOF
                    ' The type, sign and URL are cleared for each row, so a row cannot carry over
                    ' the previous row's values through these variables.
                    strTypeFact = ""
                    strSigne = ""
                    strUrl = ""
                    DeductFactTypeSign(strTypeFact, strSigne, p_strVirType, "YES", "NO", GetValueProfilEx(Service_Name, Dsn_App, p_strProfilName, p_hashProfilVar.Item("vxinvoicexmltype").ToString, "NO"), rsMulTaux.Fields("TYPE").Value.ToString, rsMulTaux.Fields("SIGNE").Value.ToString, rsMulTaux.Fields("TYPE_XML").Value.ToString)
                    If String.Compare(p_strVirType, "vdom") = 0 OrElse String.Compare(p_strVirType, "vint") = 0 OrElse String.Compare(p_strVirType, "op") = 0 Then
                        strTypeXml = rsMulTaux.Fields("TYPE_XML").Value.ToString
                        ' For "op" the invoice XML type is always required. For "vdom" and "vint"
                        ' it is required only when the profile value is "YES". A required value
                        ' must be one of the listed codes.
                        If String.Compare(p_strVirType, "op") = 0 OrElse GetValueProfilEx(Service_Name, Dsn_App, p_strProfilName, p_hashProfilVar.Item("vxinvoicexmltype").ToString, "NO") = "YES" Then
                            If String.IsNullOrEmpty(strTypeXml) Then 'Ctrl existance
                                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_XMLTYPE", "", p_hwdRjFile, p_strVirType)
                                p_blnSuccess = False
                                Exit Sub
                            End If
                            Select Case strTypeXml
                                Case "CINV", "CMCN", "CNFA", "CREN", "DEBN", "DISP", "DNFA", "HIRI", "MSIN", "SBIN", "SOAC" 'valeurs possibles
                                Case Else
                                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_XMLTYPE_INVALID", strTypeXml, p_hwdRjFile, p_strVirType)
                                    p_blnSuccess = False
                                    Exit Sub
                            End Select
                        End If
                        strTypeXml = rsMulTaux.Fields("TYPEPAYE_XML").Value.ToString
                        ' The payee XML type is also required when the profile variable's name
                        ' itself is "opinvoicexmltypeforpayee", whatever value the profile holds.
                        If String.Compare(p_strVirType, "op") = 0 OrElse String.Compare(p_hashProfilVar.Item("vxinvoicexmltypeforpayee").ToString, "opinvoicexmltypeforpayee") = 0 OrElse GetValueProfilEx(Service_Name, Dsn_App, p_strProfilName, p_hashProfilVar.Item("vxinvoicexmltypeforpayee").ToString, "NO") = "YES" Then
                            If String.IsNullOrEmpty(strTypeXml) Then 'Ctrl existance
                                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_XMLTYPEPAYEE", "", p_hwdRjFile, p_strVirType)
                                p_blnSuccess = False
                                Exit Sub
                            End If
                            Select Case strTypeXml
                                Case "DISP", "FXDR", "PUOR", "RADM", "RPIN", "SCORE" 'valeurs possibles
                                Case Else
                                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_XMLTYPEPAYEE_INVALID", strTypeXml, p_hwdRjFile, p_strVirType)
                                    p_blnSuccess = False
                                    Exit Sub
                            End Select
                        End If
                        ' The profile value is assigned to an Integer, and 35 is used as the
                        ' default limit.
                        intLenLibInfo = GetValueProfilEx(Service_Name, Dsn_App, p_strProfilName, p_hashProfilVar.Item("vxinvoiceaddinfo").ToString, 35)
                        strTypeXml = rsMulTaux.Fields("ADD_INFO").Value.ToString
                        If Not String.IsNullOrEmpty(strTypeXml) Then
                            If strTypeXml.Length > intLenLibInfo Then
                                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_ADDINFO", intLenLibInfo.ToString, p_hwdRjFile, p_strVirType)
                                p_blnSuccess = False
                                Exit Sub
                            End If
                        End If
                    End If
                    ' The label limit works in both directions. A non-empty label longer than the
                    ' limit is rejected, and an empty label is rejected when the limit is
                    ' positive. With a limit of 0, an empty label passes but any non-empty label
                    ' is rejected.
                    intLenLibelle = GetValueProfilEx(Service_Name, Dsn_App, p_strProfilName, p_hashProfilVar.Item("vxinvoicelibstructured").ToString, 35)
                    strTypeXml = rsMulTaux.Fields("LIBELLE").Value.ToString
                    If Not String.IsNullOrEmpty(strTypeXml) Then
                        If strTypeXml.Length > intLenLibelle Then 'Ctrl existance et longueur
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_LI", intLenLibelle.ToString, p_hwdRjFile, p_strVirType)
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    Else
                        If intLenLibelle > 0 Then ' longueur paramétré mais pas de contenu dans cettre balise
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_DESCFACNONRENS", "", p_hwdRjFile, p_strVirType)
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    End If
                    ' Unlike the label, the internal reference treats any non-zero limit as
                    ' requiring a value.
                    intLenRefInt = GetValueProfilEx(Service_Name, Dsn_App, p_strProfilName, p_hashProfilVar.Item("vxinvoicerefstructured").ToString, 35)
                    strTypeXml = rsMulTaux.Fields("REFINTERNE").Value.ToString
                    If Not String.IsNullOrEmpty(strTypeXml) Then 'Ctrl existance et longueur
                        If strTypeXml.Length > intLenRefInt Then 'Ctrl existance et longueur
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_REF", intLenRefInt.ToString, p_hwdRjFile, p_strVirType)
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    Else
                        If intLenRefInt <> 0 Then ' longueur paramétré mais pas de contenu dans cettre balise
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_REFFACNONRENS", "", p_hwdRjFile, p_strVirType)
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    End If
                    If String.Compare(p_strVirType, "vdom") = 0 OrElse String.Compare(p_strVirType, "vint") = 0 Then
                        ' The beneficiary reference is checked only for "vdom" and "vint", with a
                        ' default limit of 15, even though "op" also writes the REFBENEF column.
                        intLenRefBenef = GetValueProfilEx(Service_Name, Dsn_App, p_strProfilName, p_hashProfilVar.Item("vxinvoicebenefrefstructured").ToString, 15)
                        strTypeXml = rsMulTaux.Fields("REFBENEF").Value.ToString
                        If Not String.IsNullOrEmpty(strTypeXml) Then 'Ctrl existance et longueur
                            If strTypeXml.Length > intLenRefBenef Then 'Ctrl existance et longueur
                                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_REFE", intLenRefBenef.ToString, p_hwdRjFile, p_strVirType)
                                p_blnSuccess = False
                                Exit Sub
                            End If
                        Else
                            If intLenRefBenef <> 0 Then ' longueur paramétré mais pas de contenu dans cettre balise
                                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_REFBENEFFACNONRENS", "", p_hwdRjFile, p_strVirType)
                                p_blnSuccess = False
                                Exit Sub
                            End If
                        End If
                    End If
                    If String.Compare(p_strVirType, "vts") = 0 OrElse String.Compare(p_strVirType, "vdom") = 0 OrElse String.Compare(p_strVirType, "vint") = 0 Then
                        ' Only profile value 2 sends the stored URL. It becomes a quoted SQL
                        ' literal with single quotes doubled, and DBNull becomes the SQL keyword
                        ' null. For "op", strUrl stays empty, but the URL column is not written
                        ' for that type.
                        Select Case GetValueProfilEx(Service_Name, Dsn_App, p_strProfilName, p_hashProfilVar.Item("vxurldoc").ToString, 0)
                            Case 2 'transmission en url
                                If rsMulTaux.Fields("URL").Value Is System.DBNull.Value Then
                                    strUrl = "null"
                                Else
                                    strUrl = "'" & rsMulTaux.Fields("URL").Value.ToString.Replace("'", "''") & "'"
                                End If
                            Case Else : strUrl = "null"
                        End Select
                    End If
                    'Vérifier existance et formats  : date
                    If String.Compare(p_strVirType, "op") = 0 Then
                        strTypeXml = "YES"
                    Else
                        strTypeXml = GetValueProfilEx(Service_Name, Dsn_App, p_strProfilName, p_hashProfilVar.Item("vxinvoicedatestructured").ToString, "NO")
                    End If
                    If strTypeXml = "YES" Then
                        If String.IsNullOrEmpty(rsMulTaux.Fields("DATESAIS").Value.ToString) Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_DATE_EMISSI", "", p_hwdRjFile, p_strVirType)
                            p_blnSuccess = False
                            Exit Sub
                        Else
                            ' If DATESAIS holds something that cannot be converted to Date, CType
                            ' throws. The catch block then raises error 3016 instead of a
                            ' rejection.
                            If Not IsValidDate(CType(rsMulTaux.Fields("DATESAIS").Value, Date).ToString("MM-dd-yyyy")) Then
                                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FORMAT_DATE_", "", p_hwdRjFile, p_strVirType)
                                p_blnSuccess = False
                                Exit Sub
                            Else
                                strDateFact = CType(rsMulTaux.Fields("DATESAIS").Value, Date).ToString("MM-dd-yyyy")
                                ' The text is rebuilt from its MM-dd-yyyy positions: characters 6
                                ' to 9 give the year, 0 to 1 the month and 3 to 4 the day. So
                                ' AB-CD-EFGH becomes the ODBC escape {ts 'EFGH-AB-CD 00:00:00'}.
                                strDateFact = "{ts '" & strDateFact.Substring(6, 4) & "-" & strDateFact.Substring(0, 2) & "-" & strDateFact.Substring(3, 2) & " 00:00:00'}"
                            End If
                        End If
                    Else
                        strDateFact = "null"
                    End If
                    'Vérifier existance et formats  : montant
                    If String.Compare(p_strVirType, "op") = 0 Then
                        strTypeXml = "YES"
                    Else
                        strTypeXml = GetValueProfilEx(Service_Name, Dsn_App, p_strProfilName, p_hashProfilVar.Item("vxinvoiceamountstructured").ToString, "NO")
                    End If
                    If strTypeXml = "YES" Then
                        strTypeXml = rsMulTaux.Fields("MONTANTPAYE").Value.ToString
                        If String.IsNullOrEmpty(strTypeXml) Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MONTANT_PAYE_", "", p_hwdRjFile, p_strVirType)
                            p_blnSuccess = False
                            Exit Sub
                        ElseIf Not IsValidAmount(strTypeXml) Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MONTANT_PAYE_I", "", p_hwdRjFile, p_strVirType)
                            p_blnSuccess = False
                            Exit Sub
                        Else
                            ' The same text is converted twice: AmountToSql gives the value
                            ' inserted, and AmountToDbl gives the value added to the running
                            ' total.
                            strMontant = AmountToSql(strTypeXml)
                            'Somme du montant des factures par subvirements
                            If String.Compare(strTypeFact, "381") = 0 Then 'Si facture crédit on soustrait
                                ' Lines with type "381" count negatively. For example, lines of
                                ' 100 and a "381" line of 30 total 70.
                                mntInvoice -= CDec(AmountToDbl(strTypeXml))
                            Else 'Facture débit
                                mntInvoice += CDec(AmountToDbl(strTypeXml))
                            End If
                        End If
                    Else
                        strMontant = "null"
                    End If
                    ' The array grows by one slot per row, so after the loop its length equals the
                    ' number of lines read.
                    ReDim Preserve tbsqlInsertFactPay(i)
                    strSQL.Append("INSERT INTO ")
                    strSQL.Append(strTableAbonnement)
                    strSQL.Append(" (VUNAME,VPNAME,SIGNE,NUMLIGFACT,IDTRSVIR,TYPE,LIBELLE,REFINTERNE,DATESAIS,MONTANTPAYE")
                    If String.Compare(p_strVirType, "vdom") = 0 OrElse String.Compare(p_strVirType, "vint") = 0 OrElse String.Compare(p_strVirType, "op") = 0 Then
                        strSQL.Append(",TYPE_XML,TYPEPAYE_XML,ADD_INFO,REFBENEF")
                    End If
                    If String.Compare(p_strVirType, "vts") = 0 OrElse String.Compare(p_strVirType, "vdom") = 0 OrElse String.Compare(p_strVirType, "vint") = 0 Then
                        strSQL.Append(",URL")
                    End If
                    strSQL.Append(") VALUES (")
                    strSQL.Append("'")
                    strSQL.Append(rsMulTaux.Fields("VUNAME").Value.ToString.Replace("'", "''")) ' VUNAME
                    strSQL.Append("','")
                    strSQL.Append(rsMulTaux.Fields("VPNAME").Value.ToString.Replace("'", "''")) ' VPNAME
                    strSQL.Append("',")
                    ' An empty sign is written as SQL null rather than as an empty literal.
                    strSQL.Append(If(String.IsNullOrEmpty(strSigne), "null", strSigne)) ' Signé
                    strSQL.Append(",")
                    strSQL.Append(CStr(i + 1)) ' NumLigFact
                    strSQL.Append(",")
                    strSQL.Append(p_lngIdTrsVir.ToString) ' idTrsVir
                    strSQL.Append(",")
                    strSQL.Append(strTypeFact) 'code
                    ' The N prefix makes the label and reference Unicode string literals.
                    strSQL.Append(",N'")
                    strSQL.Append(rsMulTaux.Fields("LIBELLE").Value.ToString.Replace("'", "''")) ' Libellé
                    strSQL.Append("',N'")
                    strSQL.Append(rsMulTaux.Fields("REFINTERNE").Value.ToString.Replace("'", "''")) ' référence Fact
                    strSQL.Append("',")
                    strSQL.Append(strDateFact) ' date
                    strSQL.Append(",")
                    ' strMontant is either a value from AmountToSql or the keyword null, depending
                    ' on whether amounts are required.
                    strSQL.Append(strMontant) 'montant facture au format ralmedex
                    'uniquement pour vdom, vint et op
                    If String.Compare(p_strVirType, "vdom") = 0 OrElse String.Compare(p_strVirType, "vint") = 0 OrElse String.Compare(p_strVirType, "op") = 0 Then
                        strSQL.Append(",N'")
                        strSQL.Append(rsMulTaux.Fields("TYPE_XML").Value.ToString.Replace("'", "''"))
                        strSQL.Append("',N'")
                        strSQL.Append(rsMulTaux.Fields("TYPEPAYE_XML").Value.ToString.Replace("'", "''"))
                        strSQL.Append("',N'")
                        strSQL.Append(rsMulTaux.Fields("ADD_INFO").Value.ToString.Replace("'", "''"))
                        strSQL.Append("',N'")
                        strSQL.Append(rsMulTaux.Fields("REFBENEF").Value.ToString.Replace("'", "''"))
                        strSQL.Append("'")
                    End If
                    'uniquement pour vts, vdom et vint
                    If String.Compare(p_strVirType, "vts") = 0 OrElse String.Compare(p_strVirType, "vdom") = 0 OrElse String.Compare(p_strVirType, "vint") = 0 Then
                        'URL
                        strSQL.Append(",")
                        strSQL.Append(strUrl)
                    End If
                    strSQL.Append(")")
                    tbsqlInsertFactPay(i) = strSQL.ToString
                    ' The builder is emptied after each statement, so the next row starts a new
                    ' statement.
                    strSQL.Remove(0, strSQL.Length)
                    i += 1
                    rsMulTaux.MoveNext()
                End While
                rsMulTaux.Close()
                rsMulTaux = Nothing
                ' The inserts run only after every line has passed and the total check below
                ' has passed, so a rejected transfer leaves none of its lines in the final
                ' table.
                'Vérifier que la somme des montants des factures par subvirements = montant du virement
                If String.Compare(GetValueProfilEx(Service_Name, Dsn_App, p_strProfilName, p_hashProfilVar.Item("vxinvoiceamountstructured").ToString, "NO"), "YES") = 0 OrElse String.Compare(p_strVirType, "op") = 0 Then
                    ' Absolute values are compared, so a total of -70 matches an AMOUNT of 70.
                    ' When amounts are not required, mntInvoice stays 0, and this check does not
                    ' run for non-"op" types.
                    If Math.Abs(mntInvoice) <> Math.Abs(CDec(AmountToDbl(p_hashVal.Item("AMOUNT").ToString))) Then
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LE_MONTANT_T", "", p_hwdRjFile, p_strVirType)
                        p_blnSuccess = False
                        Exit Sub
                    End If
                End If
                ' If the loop ran at all, at least one row existed, because an empty recordset was
                ' already rejected.
                If Not tbsqlInsertFactPay Is Nothing Then
                    For i = 0 To tbsqlInsertFactPay.Length - 1
                        p_oCmd.CommandText = tbsqlInsertFactPay(i)
                        ' adExecuteNoRecords tells ADO that the insert returns no rows, so no
                        ' recordset is built.
                        p_oCmd.Execute(Options:=ExecuteOptionEnum.adExecuteNoRecords)
                    Next
                End If
            End If
            ' Return inside Try still runs the Finally block.
            Return
        Catch ex As Exception
            ' Errors are re-raised as COM exceptions with code 3016. The stack trace is appended,
            ' inside comment markers, only the first time, while WriteStackTrace is still False.
            FreeDbContext(rsMulTaux, Nothing, Nothing, 0)
            If Not Me.WriteStackTrace Then
                Me.WriteStackTrace = True
                RaiseComException("[3016]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[3016]" & ex.Message)
            End If
        Finally
            ' Every early Exit Sub inside the loop leaves the recordset open, and this closes it
            ' on those paths as well as after errors.
            If Not rsMulTaux Is Nothing AndAlso rsMulTaux.State = ObjectStateEnum.adStateOpen Then rsMulTaux.Close()
            strSQL = Nothing
            strTypeFact = Nothing
            strDateFact = Nothing
            strMontant = Nothing
            strTypeXml = Nothing
            strUrl = Nothing
        End Try
    End Sub
End Class
