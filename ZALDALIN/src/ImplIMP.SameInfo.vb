' Checks that the transactions of one remittance (IDREMISE) are consistent before the remittance
' is accepted, driven by per-profile YES/NO switches read through GetValueProfilEx. The four
' SameInfo methods differ only in their switch names, the VIR_TYPE they filter on and the error
' code they raise. Each turns its enabled switches into a GROUP BY list over VIR_TMP joined to
' CPTE, counts the rows of the first group and compares that count with the remittance's
' transaction count. The two TestUnit methods instead reject a remittance that holds more than one
' transaction, either always or only when an urgent transfer is present. Every check reports its
' own failures by calling m_GenXmlRptRejet with the row index, recordset and reject-file writer it
' was given, and leaves the verdict in the ByRef p_blnSuccess.
Imports System.IO

Partial Public Class ImplIMP
    Inherits BASE

#Region "Scn controles données"

    ''' <summary>
    ''' Checks that the VIR_TYPE = 3 transactions agree on every field enabled by a "Visame..."
    ''' profile switch. p_blnSuccess comes back True when no switch is on, when the grouped query
    ''' returns no row, or when the first group holds all p_lngNumTrs transactions. A mismatch
    ''' writes an IDS_CRTLRM_XXSAME_ERR reject tagged "vint" and leaves p_blnSuccess False. Any
    ''' exception is re-raised as a COM exception prefixed [3023].
    ''' </summary>
    Private Sub m_SameInfoVint( _
                                ByRef p_oCmd As ADODB.Command, _
                                ByRef p_objRs As ADODB.Recordset, _
                                ByRef p_blnSuccess As Boolean, _
                                ByVal p_lngIdRemise As Long, _
                                ByVal p_strProfilName As String, _
                                ByVal p_i As Integer, _
                                ByRef p_hwdRptRejectFile As StreamWriter, _
                                ByVal p_lngNumTrs As Long _
                              )
        ' -----------------------------------------------------------------------------------------
        ' PURPOSE       : Verifie si les informations des operations sont identiques en fonction du parametrage
        ' ----------------------------------------------------------------------------------------
        Dim rsTMP As ADODB.Recordset = Nothing : Dim strSameAgencyFromAccount As String : Dim strSameDonOrdre As String : Dim strSamePayeur As String : Dim strSameAcctFrom As String : Dim strSameExecDate As String : Dim strSameCurrency As String
        Dim strSameExecPriorit As String : Dim strSameExecRtgs As String : Dim strSameImpFrais As String
        ' sbFields accumulates the comma-separated GROUP BY column list, and sbsSql accumulates
        ' the final query text.
        Dim sbFields As New System.Text.StringBuilder("", 256)
        Dim sbsSql As New System.Text.StringBuilder("", 1024)
        Try
            ' Reset first, so that every path that does not set it explicitly, including a reject,
            ' returns False.
            p_blnSuccess = False
            ' Each switch defaults to "NO" when the profile does not define it. String.Compare
            ' below is case-sensitive, so only the exact value "YES" enables a column.
            strSameAgencyFromAccount = GetValueProfilEx(Service_Name, Dsn_App, p_strProfilName, "Visameagencyfordebitedaccount", "NO")
            strSameDonOrdre = GetValueProfilEx(Service_Name, Dsn_App, p_strProfilName, "Visameapplicant", "NO")
            strSamePayeur = GetValueProfilEx(Service_Name, Dsn_App, p_strProfilName, "Visamepayor", "NO")
            strSameAcctFrom = GetValueProfilEx(Service_Name, Dsn_App, p_strProfilName, "Visamedebitedaccount", "NO")
            strSameExecDate = GetValueProfilEx(Service_Name, Dsn_App, p_strProfilName, "Visameexecutiondate", "NO")
            strSameCurrency = GetValueProfilEx(Service_Name, Dsn_App, p_strProfilName, "Visamecurrency", "NO")
            strSameExecPriorit = GetValueProfilEx(Service_Name, Dsn_App, p_strProfilName, "Visamepriority", "NO")
            strSameExecRtgs = GetValueProfilEx(Service_Name, Dsn_App, p_strProfilName, "Visamertgs", "NO")
            '0027226: HELP DESK - MODIFICATION DU CONTROLE DE COHERENCE
            'janvier 2012
            strSameImpFrais = GetValueProfilEx(Service_Name, Dsn_App, p_strProfilName, "Visamefeesimputation", "NO")
            ' The first column is appended with no leading comma. Each later column adds a comma
            ' only when the list is already non-empty, so any subset of switches yields a valid
            ' list. For example, enabling only the payor and date switches gives
            ' "VIR_TMP.PAYEUR,VIR_TMP.OP_DATE".
            If String.Compare(strSameAgencyFromAccount, "YES") = 0 Then
                ' c1 is the CPTE row joined on the debited account, so this groups by the agency
                ' of the debited account rather than by a VIR_TMP column.
                sbFields.Append("c1.CODEAGENCE")
            End If

            If String.Compare(strSameDonOrdre, "YES") = 0 Then
                If sbFields.Length <> 0 Then
                    sbFields.Append(",")
                End If
                sbFields.Append("VIR_TMP.DONORDRE")
            End If
            If String.Compare(strSamePayeur, "YES") = 0 Then
                If sbFields.Length <> 0 Then
                    sbFields.Append(",")
                End If
                sbFields.Append("VIR_TMP.PAYEUR")
            End If
            If String.Compare(strSameAcctFrom, "YES") = 0 Then
                If sbFields.Length <> 0 Then
                    sbFields.Append(",")
                End If
                sbFields.Append("VIR_TMP.ACCT_FROM")
            End If
            If String.Compare(strSameExecDate, "YES") = 0 Then
                If sbFields.Length <> 0 Then
                    sbFields.Append(",")
                End If
                sbFields.Append("VIR_TMP.OP_DATE")
            End If
            If String.Compare(strSameCurrency, "YES") = 0 Then
                If sbFields.Length <> 0 Then
                    sbFields.Append(",")
                End If
                sbFields.Append("VIR_TMP.CURRENCY_AMOUNT")
            End If
            If String.Compare(strSameExecPriorit, "YES") = 0 Then
                If sbFields.Length <> 0 Then
                    sbFields.Append(",")
                End If
                sbFields.Append("VIR_TMP.EXECPRIORIT")
            End If
            If String.Compare(strSameExecRtgs, "YES") = 0 Then
                If sbFields.Length <> 0 Then
                    sbFields.Append(",")
                End If
                sbFields.Append("VIR_TMP.EXECRTGS")
            End If
            If String.Compare(strSameImpFrais, "YES") = 0 Then
                If sbFields.Length <> 0 Then
                    sbFields.Append(",")
                End If
                sbFields.Append("VIR_TMP.IMP_FRAIS")
            End If


            ' With no switch enabled there is nothing to compare, and the remittance passes
            ' without any query being run.
            If sbFields.Length <> 0 Then
                ' The query counts rows per distinct combination of the chosen columns. If every
                ' transaction shares those values, there is exactly one group and its count equals
                ' the total.
                sbsSql.Append("select count(*) AS NUM from VIR_TMP,CPTE c1 where VIR_TMP.VPNAME='")
                ' The entity name is embedded as an SQL string literal, so single quotes are
                ' doubled to keep the literal closed at the right place.
                sbsSql.Append(Replace(Entity_Name, "'", "''"))
                sbsSql.Append("' and VIR_TMP.VIR_TYPE = 3 and VIR_TMP.IDREMISE = ")
                sbsSql.Append(p_lngIdRemise.ToString)
                ' This is an inner join on the debited account, so a VIR_TMP row whose ACCT_FROM
                ' has no CPTE match is not counted. That row alone can make the count differ from
                ' p_lngNumTrs.
                sbsSql.Append(" and c1.COMPTE = VIR_TMP.ACCT_FROM GROUP BY ")
                sbsSql.Append(sbFields.ToString)
                p_oCmd.CommandText = sbsSql.ToString
                rsTMP = p_oCmd.Execute
                ' Only the first group row is read. Worked example: with p_lngNumTrs = 3, payor
                ' and date enabled, and one date differing, the groups hold 2 and 1 rows.
                ' Whichever comes first is not 3, so the remittance is rejected. If all three
                ' dates match, the single row has NUM = 3 and the check passes.
                If rsTMP.EOF = False Then
                    If p_lngNumTrs <> CLng(rsTMP.Fields.Item("NUM").Value) Then
                        m_GenXmlRptRejet(p_i, p_objRs, "IDS_CRTLRM_XXSAME_ERR", "", p_hwdRptRejectFile, "vint")

                    Else
                        p_blnSuccess = True
                    End If
                Else
                    ' An empty result, meaning no matching VIR_TMP row for this entity, type and
                    ' remittance, is treated as a pass.
                    p_blnSuccess = True
                End If
                FreeDbContext(rsTMP, Nothing, Nothing, 0)
                sbsSql = Nothing
            Else
                p_blnSuccess = True
            End If
            sbFields = Nothing
            sbsSql = Nothing
        Catch Excep As Exception
            sbFields = Nothing
            sbsSql = Nothing
            FreeDbContext(rsTMP, Nothing, Nothing, 0)
            ' WriteStackTrace is a member flag shared by every error path in the class. Only the
            ' first exception raised while it is False carries the stack trace, appended inside
            ' "<!-- -->". After that, errors carry just the message.
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[3023]" & Excep.Message & "<!--" & Excep.StackTrace & "-->")
            Else
                RaiseComException("[3023]" & Excep.Message)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Applies the same grouping check to VIR_TYPE = 4 transactions using the "Vcsame..." switches.
    ''' It offers only six columns: agency, applicant, payor, debited account, execution date and
    ''' currency. A reject is tagged "vcom", and exceptions are raised with prefix [3024].
    ''' </summary>
    Private Sub m_SameInfoVcom( _
                                ByRef p_oCmd As ADODB.Command, _
                                ByRef p_objRs As ADODB.Recordset, _
                                ByRef p_blnSuccess As Boolean, _
                                ByVal p_lngIdRemise As Long, _
                                ByVal p_strProfilName As String, _
                                ByVal p_i As Integer, _
                                ByRef p_hwdRptRejectFile As StreamWriter, _
                                ByVal p_lngNumTrs As Long _
                              )
        ' -----------------------------------------------------------------------------------------
        ' PURPOSE       : Verifie si les informations des operations sont identiques en fonction du parametrage
        ' ----------------------------------------------------------------------------------------
        Dim rsTMP As ADODB.Recordset = Nothing : Dim strSameAgencyFromAccount As String : Dim strSameDonOrdre As String : Dim strSamePayeur As String : Dim strSameAcctFrom As String : Dim strSameExecDate As String
        Dim strSameCurrency As String
        Dim sbFields As New System.Text.StringBuilder("", 256)
        Dim sbsSql As New System.Text.StringBuilder("", 1024)
        Try

            ' Starts as False so a reject or an early exception leaves the check failed.
            p_blnSuccess = False
            strSameAgencyFromAccount = GetValueProfilEx(Service_Name, Dsn_App, p_strProfilName, "Vcsameagencyfordebitedaccount", "NO")
            strSameDonOrdre = GetValueProfilEx(Service_Name, Dsn_App, p_strProfilName, "Vcsameapplicant", "NO")
            strSamePayeur = GetValueProfilEx(Service_Name, Dsn_App, p_strProfilName, "Vcsamepayor", "NO")
            strSameAcctFrom = GetValueProfilEx(Service_Name, Dsn_App, p_strProfilName, "Vcsamedebitedaccount", "NO")
            strSameExecDate = GetValueProfilEx(Service_Name, Dsn_App, p_strProfilName, "Vcsameexecutiondate", "NO")
            strSameCurrency = GetValueProfilEx(Service_Name, Dsn_App, p_strProfilName, "Vcsamecurrency", "NO")


            ' The column list is built exactly as in m_SameInfoVint, with a comma added only after
            ' the first enabled column.
            If String.Compare(strSameAgencyFromAccount, "YES") = 0 Then
                sbFields.Append("c1.CODEAGENCE")
            End If

            If String.Compare(strSameDonOrdre, "YES") = 0 Then
                If sbFields.Length <> 0 Then
                    sbFields.Append(",")
                End If
                sbFields.Append("VIR_TMP.DONORDRE")
            End If
            If String.Compare(strSamePayeur, "YES") = 0 Then
                If sbFields.Length <> 0 Then
                    sbFields.Append(",")
                End If
                sbFields.Append("VIR_TMP.PAYEUR")
            End If
            If String.Compare(strSameAcctFrom, "YES") = 0 Then
                If sbFields.Length <> 0 Then
                    sbFields.Append(",")
                End If
                sbFields.Append("VIR_TMP.ACCT_FROM")
            End If
            If String.Compare(strSameExecDate, "YES") = 0 Then
                If sbFields.Length <> 0 Then
                    sbFields.Append(",")
                End If
                sbFields.Append("VIR_TMP.OP_DATE")
            End If
            If String.Compare(strSameCurrency, "YES") = 0 Then
                If sbFields.Length <> 0 Then
                    sbFields.Append(",")
                End If
                sbFields.Append("VIR_TMP.CURRENCY_AMOUNT")
            End If


            ' No enabled switch means no query and an automatic pass.
            If sbFields.Length <> 0 Then
                sbsSql.Append("select count(*) AS NUM from VIR_TMP,CPTE c1 where VIR_TMP.VPNAME='")
                sbsSql.Append(Replace(Entity_Name, "'", "''"))
                ' Same count-per-group query as the other SameInfo methods, restricted here to
                ' VIR_TYPE = 4 and the current remittance.
                sbsSql.Append("' and VIR_TMP.VIR_TYPE = 4 and VIR_TMP.IDREMISE = ")
                sbsSql.Append(p_lngIdRemise.ToString)
                sbsSql.Append(" and c1.COMPTE = VIR_TMP.ACCT_FROM GROUP BY ")
                sbsSql.Append(sbFields.ToString)
                p_oCmd.CommandText = sbsSql.ToString
                rsTMP = p_oCmd.Execute
                ' Passes only when the first group's count equals p_lngNumTrs, which means all
                ' counted rows fell into a single group.
                If rsTMP.EOF = False Then
                    If p_lngNumTrs <> CLng(rsTMP.Fields.Item("NUM").Value) Then
                        m_GenXmlRptRejet(p_i, p_objRs, "IDS_CRTLRM_XXSAME_ERR", "", p_hwdRptRejectFile, "vcom")
                    Else
                        p_blnSuccess = True
                    End If
                Else
                    p_blnSuccess = True
                End If
                FreeDbContext(rsTMP, Nothing, Nothing, 0)
                sbsSql = Nothing
            Else
                p_blnSuccess = True
            End If
            sbFields = Nothing
            sbsSql = Nothing
        Catch Excep As Exception
            sbFields = Nothing
            sbsSql = Nothing
            FreeDbContext(rsTMP, Nothing, Nothing, 0)
            ' The same shared WriteStackTrace rule applies, with error code [3024].
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[3024]" & Excep.Message & "<!--" & Excep.StackTrace & "-->")
            Else
                RaiseComException("[3024]" & Excep.Message)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Applies the grouping check to VIR_TYPE = 5 transactions using the "Chqsame..." switches.
    ''' Compared with the vcom check, it adds a finality column. A reject is tagged "chq", and
    ''' exceptions are raised with prefix [3025].
    ''' </summary>
    Private Sub m_SameInfoChq( _
                               ByRef p_oCmd As ADODB.Command, _
                               ByRef p_objRs As ADODB.Recordset, _
                               ByRef p_blnSuccess As Boolean, _
                               ByVal p_lngIdRemise As Long, _
                               ByVal p_strProfilName As String, _
                               ByVal p_i As Integer, _
                               ByRef p_hwdRptRejectFile As StreamWriter, _
                               ByVal p_lngNumTrs As Long _
                             )
        ' -----------------------------------------------------------------------------------------
        ' PURPOSE       : Verifie si les informations des operations sont identiques en fonction du parametrage
        ' ----------------------------------------------------------------------------------------
        Dim rsTMP As ADODB.Recordset = Nothing : Dim strSameAgencyFromAccount As String : Dim strSameDonOrdre As String
        Dim strSamePayeur As String : Dim strSameAcctFrom As String : Dim strSameExecDate As String : Dim strSameCurrency As String : Dim strSameFinality As String
        Dim sbFields As New System.Text.StringBuilder("", 256)
        Dim sbsSql As New System.Text.StringBuilder("", 1024)
        Try
            p_blnSuccess = False
            strSameAgencyFromAccount = GetValueProfilEx(Service_Name, Dsn_App, p_strProfilName, "Chqsameagencyfordebitedaccount", "NO")
            strSameDonOrdre = GetValueProfilEx(Service_Name, Dsn_App, p_strProfilName, "Chqsameapplicant", "NO")
            strSamePayeur = GetValueProfilEx(Service_Name, Dsn_App, p_strProfilName, "Chqsamepayor", "NO")
            strSameAcctFrom = GetValueProfilEx(Service_Name, Dsn_App, p_strProfilName, "Chqsamedebitedaccount", "NO")
            strSameExecDate = GetValueProfilEx(Service_Name, Dsn_App, p_strProfilName, "Chqsameexecutiondate", "NO")
            strSameCurrency = GetValueProfilEx(Service_Name, Dsn_App, p_strProfilName, "Chqsamecurrency", "NO")
            ' This switch is specific to this check and adds VIR_TMP.FINALITY as the last grouping
            ' column.
            strSameFinality = GetValueProfilEx(Service_Name, Dsn_App, p_strProfilName, "Chqsamefinality", "NO")
            If String.Compare(strSameAgencyFromAccount, "YES") = 0 Then
                sbFields.Append("c1.CODEAGENCE")
            End If

            If String.Compare(strSameDonOrdre, "YES") = 0 Then
                If sbFields.Length <> 0 Then
                    sbFields.Append(",")
                End If
                sbFields.Append("VIR_TMP.DONORDRE")
            End If
            If String.Compare(strSamePayeur, "YES") = 0 Then
                If sbFields.Length <> 0 Then
                    sbFields.Append(",")
                End If
                sbFields.Append("VIR_TMP.PAYEUR")
            End If
            If String.Compare(strSameAcctFrom, "YES") = 0 Then
                If sbFields.Length <> 0 Then
                    sbFields.Append(",")
                End If
                sbFields.Append("VIR_TMP.ACCT_FROM")
            End If
            If String.Compare(strSameExecDate, "YES") = 0 Then
                If sbFields.Length <> 0 Then
                    sbFields.Append(",")
                End If
                sbFields.Append("VIR_TMP.OP_DATE")
            End If
            If String.Compare(strSameCurrency, "YES") = 0 Then
                If sbFields.Length <> 0 Then
                    sbFields.Append(",")
                End If
                sbFields.Append("VIR_TMP.CURRENCY_AMOUNT")
            End If
            If String.Compare(strSameFinality, "YES") = 0 Then
                If sbFields.Length <> 0 Then
                    sbFields.Append(",")
                End If
                sbFields.Append("VIR_TMP.FINALITY")
            End If
            ' Builds the query only when at least one column was enabled. Otherwise it falls
            ' through to an unconditional pass.
            If sbFields.Length <> 0 Then
                sbsSql.Append("select count(*) AS NUM from VIR_TMP,CPTE c1 where VIR_TMP.VPNAME='")
                sbsSql.Append(Replace(Entity_Name, "'", "''"))
                ' The VIR_TYPE filter is the only difference in this query from the Vint and Vcom
                ' versions.
                sbsSql.Append("' and VIR_TMP.VIR_TYPE = 5 and VIR_TMP.IDREMISE = ")
                sbsSql.Append(p_lngIdRemise.ToString)
                sbsSql.Append(" and c1.COMPTE = VIR_TMP.ACCT_FROM GROUP BY ")
                sbsSql.Append(sbFields.ToString)
                p_oCmd.CommandText = sbsSql.ToString
                rsTMP = p_oCmd.Execute
                ' When the first group's NUM differs from p_lngNumTrs, the transactions differ on
                ' at least one chosen column, or some were dropped by the CPTE join.
                If rsTMP.EOF = False Then
                    If p_lngNumTrs <> CLng(rsTMP.Fields.Item("NUM").Value) Then
                        m_GenXmlRptRejet(p_i, p_objRs, "IDS_CRTLRM_XXSAME_ERR", "", p_hwdRptRejectFile, "chq")

                    Else
                        p_blnSuccess = True
                    End If
                Else
                    p_blnSuccess = True
                End If
                FreeDbContext(rsTMP, Nothing, Nothing, 0)
                sbsSql = Nothing
            Else
                p_blnSuccess = True
            End If
            sbFields = Nothing
            sbsSql = Nothing
        Catch Excep As Exception
            sbFields = Nothing
            sbsSql = Nothing
            FreeDbContext(rsTMP, Nothing, Nothing, 0)
            ' The same shared WriteStackTrace rule applies, with error code [3025].
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[3025]" & Excep.Message & "<!--" & Excep.StackTrace & "-->")
            Else
                RaiseComException("[3025]" & Excep.Message)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Applies the grouping check to VIR_TYPE = 6 transactions using the "prsame..." switches. It
    ''' has its own set of columns, including a computed MOTIF length and an optional
    ''' per-transaction sequence function. A reject is tagged "prelev", and exceptions are raised
    ''' with prefix [3026].
    ''' </summary>
    Private Sub m_SameInfoPrelev( _
                                  ByRef p_oCmd As ADODB.Command, _
                                  ByRef p_objRs As ADODB.Recordset, _
                                  ByRef p_blnSuccess As Boolean, _
                                  ByVal p_lngIdRemise As Long, _
                                  ByVal p_strProfilName As String, _
                                  ByVal p_i As Integer, _
                                  ByRef p_hwdRptRejectFile As StreamWriter, _
                                  ByVal p_lngNumTrs As Long _
                                )
        ' -----------------------------------------------------------------------------------------
        ' PURPOSE       : Verifie si les informations des operations sont identiques en fonction du parametrage
        ' ----------------------------------------------------------------------------------------
        Dim rsTMP As ADODB.Recordset = Nothing : Dim strSamePresentation As String : Dim strSamePresBranch As String : Dim strSameType As String : Dim strSamePayee As String : Dim strSameCreditedAcct As String
        Dim strSameMatDate As String : Dim strSameProcType As String : Dim strSameFinality As String : Dim strSameCurrency As String : Dim strSameSequence As String
        Dim strUseSequence As String
        Dim sbFields As New System.Text.StringBuilder("", 256)
        Dim sbsSql As New System.Text.StringBuilder("", 1024)
        Try

            p_blnSuccess = False
            ' Every prsame switch defaults to "NO".
            strSamePresentation = GetValueProfilEx(Service_Name, Dsn_App, p_strProfilName, "prsamepresentation", "NO")
            strSamePresBranch = GetValueProfilEx(Service_Name, Dsn_App, p_strProfilName, "prsamepresentationbranch", "NO")
            strSameType = GetValueProfilEx(Service_Name, Dsn_App, p_strProfilName, "prsametype", "NO")
            strSamePayee = GetValueProfilEx(Service_Name, Dsn_App, p_strProfilName, "prsamepayee", "NO")
            strSameCreditedAcct = GetValueProfilEx(Service_Name, Dsn_App, p_strProfilName, "prsamecreditedaccount", "NO")
            strSameMatDate = GetValueProfilEx(Service_Name, Dsn_App, p_strProfilName, "prsamematuritydate", "NO")
            strSameProcType = GetValueProfilEx(Service_Name, Dsn_App, p_strProfilName, "prsameproceduretype", "NO")
            strSameFinality = GetValueProfilEx(Service_Name, Dsn_App, p_strProfilName, "prsamefinality", "NO")
            strSameCurrency = GetValueProfilEx(Service_Name, Dsn_App, p_strProfilName, "prsamecurrency", "NO")
            strSameSequence = GetValueProfilEx(Service_Name, Dsn_App, p_strProfilName, "prsamesequence", "NO")
            ' Unlike the others, prusesequence defaults to "YES". The sequence column is therefore
            ' governed by prsamesequence unless a profile explicitly turns prusesequence off.
            strUseSequence = GetValueProfilEx(Service_Name, Dsn_App, p_strProfilName, "prusesequence", "YES")
            ' The presentation switch groups on DONORDRE, the same column the transfer checks use
            ' for the applicant.
            If String.Compare(strSamePresentation, "YES") = 0 Then
                sbFields.Append("VIR_TMP.DONORDRE")
            End If

            If String.Compare(strSamePresBranch, "YES") = 0 Then
                If sbFields.Length <> 0 Then
                    sbFields.Append(",")
                End If
                sbFields.Append("VIR_TMP.PRESENTATION_AGENCE")
            End If
            If String.Compare(strSameType, "YES") = 0 Then
                If sbFields.Length <> 0 Then
                    sbFields.Append(",")
                End If
                sbFields.Append("VIR_TMP.VIR_MODE")
            End If
            If String.Compare(strSamePayee, "YES") = 0 Then
                If sbFields.Length <> 0 Then
                    sbFields.Append(",")
                End If
                sbFields.Append("VIR_TMP.PAYE")
            End If
            If String.Compare(strSameCreditedAcct, "YES") = 0 Then
                If sbFields.Length <> 0 Then
                    sbFields.Append(",")
                End If
                ' The credited-account switch groups on ACCT_FROM, which is also the column joined
                ' to CPTE below.
                sbFields.Append("VIR_TMP.ACCT_FROM")
            End If
            If String.Compare(strSameMatDate, "YES") = 0 Then
                If sbFields.Length <> 0 Then
                    sbFields.Append(",")
                End If
                sbFields.Append("VIR_TMP.OP_DATE")
            End If
            If String.Compare(strSameCurrency, "YES") = 0 Then
                If sbFields.Length <> 0 Then
                    sbFields.Append(",")
                End If
                sbFields.Append("VIR_TMP.CURRENCY_AMOUNT")
            End If
            If String.Compare(strSameProcType, "YES") = 0 Then
                If sbFields.Length <> 0 Then
                    sbFields.Append(",")
                End If
                ' The ODBC {fn length(...)} escape groups by the length of MOTIF, not its text.
                ' Two motifs of equal length therefore fall into the same group even if their
                ' contents differ.
                sbFields.Append("{fn length(VIR_TMP.MOTIF)}")
            End If
            If String.Compare(strSameFinality, "YES") = 0 Then
                If sbFields.Length <> 0 Then
                    sbFields.Append(",")
                End If
                sbFields.Append("VIR_TMP.FINALITY")
            End If

            ' The sequence column is added only when both prusesequence and prsamesequence are
            ' exactly "YES". If either is anything else, the column is left out.
            If String.Compare(strUseSequence, "YES") = 0 AndAlso String.Compare(strSameSequence, "YES") = 0 Then
                If sbFields.Length <> 0 Then
                    sbFields.Append(",")
                End If
                ' The database function is called unqualified when Dsn_FiType is 2 and with a
                ' "dbo." schema prefix otherwise. Its result per IDTRSVIR becomes one more
                ' grouping key.
                If Dsn_FiType = 2 Then
                    sbFields.Append("GroupPrelevByRankOnVirTmp(VIR_TMP.IDTRSVIR)")
                Else

                    sbFields.Append("dbo.GroupPrelevByRankOnVirTmp(VIR_TMP.IDTRSVIR)")
                End If
            End If
            ' Even the sequence column alone is enough to trigger the query.
            If sbFields.Length <> 0 Then
                sbsSql.Append("select count(*) AS NUM from VIR_TMP,CPTE c1 where VIR_TMP.VPNAME='")
                sbsSql.Append(Replace(Entity_Name, "'", "''"))
                ' Restricts the count to VIR_TYPE = 6 rows of this entity and remittance.
                sbsSql.Append("' and VIR_TMP.VIR_TYPE = 6 and VIR_TMP.IDREMISE = ")
                sbsSql.Append(p_lngIdRemise.ToString)
                sbsSql.Append(" and c1.COMPTE = VIR_TMP.ACCT_FROM GROUP BY ")
                sbsSql.Append(sbFields.ToString)
                p_oCmd.CommandText = sbsSql.ToString
                rsTMP = p_oCmd.Execute
                ' An empty result passes. Otherwise the first group must contain all p_lngNumTrs
                ' transactions.
                If rsTMP.EOF = False Then
                    If p_lngNumTrs <> CLng(rsTMP.Fields.Item("NUM").Value) Then
                        m_GenXmlRptRejet(p_i, p_objRs, "IDS_CRTLRM_XXSAME_ERR", "", p_hwdRptRejectFile, "prelev")
                    Else
                        p_blnSuccess = True
                    End If
                Else
                    p_blnSuccess = True
                End If
                FreeDbContext(rsTMP, Nothing, Nothing, 0)
                sbsSql = Nothing
            Else
                p_blnSuccess = True
            End If
            sbFields = Nothing
            sbsSql = Nothing
        Catch Excep As Exception
            sbFields = Nothing
            sbsSql = Nothing
            FreeDbContext(rsTMP, Nothing, Nothing, 0)
            ' The same shared WriteStackTrace rule applies, with error code [3026].
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[3026]" & Excep.Message & "<!--" & Excep.StackTrace & "-->")
            Else
                RaiseComException("[3026]" & Excep.Message)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Enforces the single-transaction rule for "Vt" profiles. A reject is tagged "vts", and
    ''' exceptions are raised with prefix [3027]. This method never assigns False to p_blnSuccess,
    ''' so after a reject p_blnSuccess keeps whatever value the caller passed in.
    ''' </summary>
    Private Sub m_TestUnitVts(ByRef p_oCmd As ADODB.Command, ByVal p_lngIdRemise As Long, ByRef p_blnSuccess As Boolean, ByVal p_strProfilName As String, ByVal p_i As Integer, ByRef p_hwdRptRejectFile As StreamWriter, _
                                           ByVal p_lngNumTrs As Long, ByRef p_objRs As ADODB.Recordset)
        Dim strMakeUnitRemiteIfUrgent As String
        Dim rsTMP As ADODB.Recordset = Nothing
        Dim sbsSql As New System.Text.StringBuilder("", 512)
        Try
            Dim strUnit As String = GetValueProfilEx(Service_Name, Dsn_App, p_strProfilName, "Vtunitremittance", "NO")
            strMakeUnitRemiteIfUrgent = GetValueProfilEx(Service_Name, Dsn_App, p_strProfilName, "Vtmakeunitremittanceifurgentpayment", "NO")
            ' When Vtunitremittance is "YES", any remittance with more than one transaction is
            ' rejected outright. A count of 0 or 1 passes.
            If String.Compare(strUnit, "YES") = 0 Then
                If p_lngNumTrs > 1 Then
                    m_GenXmlRptRejet(p_i, p_objRs, "IDS_CRTLRM_XXUNIT_ERR", "", p_hwdRptRejectFile, "vts")

                Else
                    p_blnSuccess = True
                End If
            ElseIf p_lngNumTrs = 1 Then
                p_blnSuccess = True
            Else
                ' This branch is reached when the unit switch is off and the count is 0 or more
                ' than 1. The remittance is rejected only if the urgent switch is on and at least
                ' one urgent transfer exists.
                If String.Compare(strMakeUnitRemiteIfUrgent, "YES") = 0 Then
                    ' Counts rows with EXECPRIORIT = 1 among VIR_TYPE = 1 transactions of this
                    ' remittance. Unlike the SameInfo queries, there is no VPNAME filter and no
                    ' CPTE join.
                    sbsSql.Append("SELECT count(*) AS NUM FROM VIR_TMP WHERE VIR_TMP.EXECPRIORIT = 1 and VIR_TMP.VIR_TYPE = 1 and VIR_TMP.IDREMISE = ")
                    sbsSql.Append(p_lngIdRemise.ToString)
                    p_oCmd.CommandText = sbsSql.ToString
                    rsTMP = p_oCmd.Execute
                    If rsTMP.EOF = False Then
                        ' For example, with 4 transactions and one of them urgent, NUM = 1 and the
                        ' remittance is rejected. With no urgent transaction, NUM = 0 and it
                        ' passes.
                        If CLng(rsTMP.Fields.Item("NUM").Value) >= 1 Then
                            m_GenXmlRptRejet(p_i, p_objRs, "IDS_CRTLRM_XXUNIT_ERR", "", p_hwdRptRejectFile, "vts")
                        Else
                            p_blnSuccess = True
                        End If
                    Else
                        ' If the count query returns no row, the remittance passes.
                        p_blnSuccess = True
                    End If
                    FreeDbContext(rsTMP, Nothing, Nothing, 0)
                    sbsSql = Nothing
                Else
                    ' With the urgent switch off, a multi-transaction remittance is accepted.
                    p_blnSuccess = True
                End If
            End If
        Catch ex As Exception
            sbsSql = Nothing
            FreeDbContext(rsTMP, Nothing, Nothing, 0)
            ' The same shared WriteStackTrace rule applies, with error code [3027].
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[3027]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[3027]" & ex.Message)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Runs the same single-transaction test as m_TestUnitVts, but reads the "Vd" profile switches,
    ''' tags rejects "vdom" and raises errors with prefix [3028]. As there, p_blnSuccess is only
    ''' ever set to True.
    ''' </summary>
    Private Sub m_TestUnitVdom(ByRef p_oCmd As ADODB.Command, ByVal p_lngIdRemise As Long, ByRef p_blnSuccess As Boolean, ByVal p_strProfilName As String, ByVal p_i As Integer, ByRef p_hwdRptRejectFile As StreamWriter, _
                                           ByVal p_lngNumTrs As Long, ByRef p_objRs As ADODB.Recordset)
        Dim strMakeUnitRemiteIfUrgent As String
        Dim rsTMP As ADODB.Recordset = Nothing
        Dim sbsSql As New System.Text.StringBuilder("", 512)
        Try
            Dim strUnit As String = GetValueProfilEx(Service_Name, Dsn_App, p_strProfilName, "Vdunitremittance", "NO")
            strMakeUnitRemiteIfUrgent = GetValueProfilEx(Service_Name, Dsn_App, p_strProfilName, "Vdmakeunitremittanceifurgentpayment", "NO")
            ' If the unit switch is on, more than one transaction is rejected. Otherwise a single
            ' transaction always passes.
            If String.Compare(strUnit, "YES") = 0 Then
                If p_lngNumTrs > 1 Then
                    m_GenXmlRptRejet(p_i, p_objRs, "IDS_CRTLRM_XXUNIT_ERR", "", p_hwdRptRejectFile, "vdom")

                Else
                    p_blnSuccess = True
                End If
            ElseIf p_lngNumTrs = 1 Then
                p_blnSuccess = True
            Else
                If String.Compare(strMakeUnitRemiteIfUrgent, "YES") = 0 Then
                    ' The urgent-transfer count uses the same filter as m_TestUnitVts, including
                    ' VIR_TYPE = 1.
                    sbsSql.Append("SELECT count(*) AS NUM FROM VIR_TMP WHERE VIR_TMP.EXECPRIORIT = 1 and VIR_TMP.VIR_TYPE = 1 and VIR_TMP.IDREMISE = ")
                    sbsSql.Append(p_lngIdRemise.ToString)
                    p_oCmd.CommandText = sbsSql.ToString
                    rsTMP = p_oCmd.Execute
                    If rsTMP.EOF = False Then
                        ' Any urgent transfer in a multi-transaction remittance causes a reject.
                        If CLng(rsTMP.Fields.Item("NUM").Value) >= 1 Then
                            m_GenXmlRptRejet(p_i, p_objRs, "IDS_CRTLRM_XXUNIT_ERR", "", p_hwdRptRejectFile, "vdom")
                        Else
                            p_blnSuccess = True
                        End If
                    Else
                        p_blnSuccess = True
                    End If
                    FreeDbContext(rsTMP, Nothing, Nothing, 0)
                    sbsSql = Nothing
                Else
                    p_blnSuccess = True
                End If
            End If
        Catch ex As Exception
            sbsSql = Nothing
            FreeDbContext(rsTMP, Nothing, Nothing, 0)
            ' The same shared WriteStackTrace rule applies, with error code [3028].
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[3028]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[3028]" & ex.Message)
            End If
        End Try
    End Sub

#End Region

End Class
