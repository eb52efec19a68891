Imports System.Text
Imports ADODB

Public Class ImplRTRANSACTIONS
    Inherits BASE

    Public Function ImplLstIncTrs(ByVal p_strType As String, ByVal p_strWhere As String, ByVal p_strCurrentPage As String, ByVal p_strPageSize As String, Optional ByVal p_strNbRef As String = "", Optional ByVal p_strNbRefRmv As String = "", Optional ByVal p_NbRefAll As String = "") As String

        Dim l_szXmlOut As New StringBuilder("", 4096)
        Dim l_szSQLQuery As New StringBuilder("", 1024)
        Dim l_szXmlQuery As New StringBuilder("", 1024)
        Dim l_szStatusInc As String = "2002"

        Dim l_cnDbConnection As Connection = New Connection
        Dim l_rsCommand As Command = New Command
        Dim l_rsResult As Recordset = Nothing
        Dim l_aryDBValues As Array
        Dim l_intCpt As Integer

        Dim l_strOpDate As String
        Dim l_szXmlRq As New StringBuilder("", 256)

        ImplLstIncTrs = ""

        Try

            InitCommand(l_rsCommand, True)

            With l_cnDbConnection
                .CursorLocation = CursorLocationEnum.adUseClient
                .Open(Dsn_Fi)
            End With

            InitConnection(l_cnDbConnection)

            'positionnement sur le bon contexte de DB (FI)
            l_rsCommand.ActiveConnection = l_cnDbConnection

            If (String.Compare(p_strType, "1006") = 0) Then

                'pour la fonction "voir comptes incidentés"
                'on remet le statut de la condition de recherche à 2002
                'si le signal gérant les incidents n'est pas activé
                l_szXmlQuery.Append("SELECT SIGNALINC FROM GESTION_REGLE WHERE VPNAME = '")
                l_szXmlQuery.Append(Entity_Name)
                l_szXmlQuery.Append("'")

                l_rsCommand.CommandText = l_szXmlQuery.ToString()
                l_szXmlQuery.Remove(0, l_szXmlQuery.Length)

                l_rsResult = l_rsCommand.Execute()

                If (Not l_rsResult.EOF) Then

                    If ((CInt(l_rsResult("SIGNALINC").Value) = 0)) Then
                        l_szStatusInc = "8"
                    End If

                End If

                l_rsResult.Close()
                l_rsResult = Nothing

                'CONSTRUCTION DE LA REQUETE PRINCIPALE

                l_szSQLQuery.Append(" select count(*) AS NUMELMNT from CAT_TRANS_PAY,CPTE,REMISE,VIR ")
                l_szSQLQuery.Append(p_strWhere)
                l_szSQLQuery.Append(" AND VIR.IDMANDAT IS NOT NULL AND VIR.STATUS = ")
                l_szSQLQuery.Append(l_szStatusInc)
                l_szSQLQuery.Append(" AND REMISE.IDREMISE = VIR.IDREMISE AND VIR.VIR_TYPE=6 AND VIR.VPNAME='")
                l_szSQLQuery.Append(Entity_Name)
                l_szSQLQuery.Append("'")

                l_szXmlQuery.Append(" select VIR.IDREMISE,VIR.IDTRSVIR,VIR.STATUS,VIR.ACCT_FROM,VIR.REFERENCE,VIR.OP_DATE,VIR.AMOUNT,VIR.CURRENCY_AMOUNT,VIR.BENEF_NAME,")
                l_szXmlQuery.Append("  BENEF_TMP.BENEF_COUNTRY, BENEF_TMP.BENEF_BANK_NAME,")
                l_szXmlQuery.Append("  BENEF_TMP.BENEF_BANK_COUNTRY, BENEF_TMP.BENEF_BIC_CODE,")
                l_szXmlQuery.Append("  BENEF_TMP.BENEF_RIB_TYPE, BENEF_TMP.BENEF_TOWN,")
                l_szXmlQuery.Append("  BENEF_TMP.BENEF_BANK_TOWN, BENEF_TMP.BENEF_LABEL,")
                l_szXmlQuery.Append("  BENEF_TMP.BENEF_RIB")
                l_szXmlQuery.Append("  from CAT_TRANS_PAY,CPTE,REMISE,VIR ")
                l_szXmlQuery.Append("  left outer join BENEF_TMP on VIR.BENEF_NAME=BENEF_TMP.BENEF_NAME and VIR.IDTRSVIR=BENEF_TMP.IDTRSVIRPROD and VIR.IS_BENEF_NAME_TIERS_OCC=BENEF_TMP.IS_TIERS_OCC")
                l_szXmlQuery.Append(p_strWhere)
                l_szXmlQuery.Append(" AND VIR.IDMANDAT IS NOT NULL AND VIR.STATUS = ")
                l_szXmlQuery.Append(l_szStatusInc)
                l_szXmlQuery.Append(" AND REMISE.IDREMISE = VIR.IDREMISE AND VIR.VIR_TYPE=6 AND VIR.VPNAME='")
                l_szXmlQuery.Append(Entity_Name)
                l_szXmlQuery.Append("'")


            ElseIf (String.Compare(p_strType, "2006") = 0) Then

                'pour la fonction "voir les comptes en attente de résolution d'incident"
                'on passe dans tous les status transitoires d'anomalies
                l_szSQLQuery.Append(" select count(*) AS NUMELMNT from CAT_TRANS_PAY,CPTE,REMISE,VIR ")
                l_szSQLQuery.Append(p_strWhere)
                l_szSQLQuery.Append(" AND VIR.IDMANDAT IS NOT NULL AND VIR.STATUS >= 20001 AND VIR.STATUS <= 20007 AND REMISE.IDREMISE = VIR.IDREMISE AND VIR.VIR_TYPE=6 AND VIR.VPNAME='")
                l_szSQLQuery.Append(Entity_Name)
                l_szSQLQuery.Append("'")

                l_szXmlQuery.Append(" select VIR.IDREMISE,VIR.IDTRSVIR,VIR.STATUS,VIR.ACCT_FROM,VIR.REFERENCE,VIR.OP_DATE,VIR.AMOUNT,VIR.CURRENCY_AMOUNT,VIR.BENEF_NAME,")
                l_szXmlQuery.Append("  BENEF_TMP.BENEF_COUNTRY, BENEF_TMP.BENEF_BANK_NAME,")
                l_szXmlQuery.Append("  BENEF_TMP.BENEF_BANK_COUNTRY, BENEF_TMP.BENEF_BIC_CODE,")
                l_szXmlQuery.Append("  BENEF_TMP.BENEF_RIB_TYPE, BENEF_TMP.BENEF_TOWN,")
                l_szXmlQuery.Append("  BENEF_TMP.BENEF_BANK_TOWN, BENEF_TMP.BENEF_LABEL,")
                l_szXmlQuery.Append("  BENEF_TMP.BENEF_RIB")
                l_szXmlQuery.Append("  from CAT_TRANS_PAY,CPTE,REMISE,VIR ")
                l_szXmlQuery.Append("  left outer join BENEF_TMP on VIR.BENEF_NAME=BENEF_TMP.BENEF_NAME and VIR.IDTRSVIR=BENEF_TMP.IDTRSVIRPROD and VIR.IS_BENEF_NAME_TIERS_OCC=BENEF_TMP.IS_TIERS_OCC")
                l_szXmlQuery.Append(p_strWhere)
                l_szXmlQuery.Append(" AND VIR.IDMANDAT IS NOT NULL AND VIR.STATUS >= 20001 AND VIR.STATUS <= 20007 AND REMISE.IDREMISE = VIR.IDREMISE AND VIR.VIR_TYPE=6 AND VIR.VPNAME='")
                l_szXmlQuery.Append(Entity_Name)
                l_szXmlQuery.Append("'")

            ElseIf (String.Compare(p_strType, "3006") = 0) Then

                'pour la fonction "voir les comptes résolus"
                'on rentre dans une et une seule condition
                'pour être accepté  => Status = 20000
                l_szSQLQuery.Append(" select count(*) AS NUMELMNT from CAT_TRANS_PAY,CPTE,REMISE,VIR ")
                l_szSQLQuery.Append(p_strWhere)
                l_szSQLQuery.Append(" AND VIR.IDMANDAT IS NOT NULL AND VIR.STATUS = 20000 AND REMISE.IDREMISE = VIR.IDREMISE AND VIR.VIR_TYPE=6 AND VIR.VPNAME='")
                l_szSQLQuery.Append(Entity_Name)
                l_szSQLQuery.Append("'")

                l_szXmlQuery.Append(" select VIR.IDREMISE,VIR.IDTRSVIR,VIR.STATUS,VIR.ACCT_FROM,VIR.REFERENCE,VIR.OP_DATE,VIR.AMOUNT,VIR.CURRENCY_AMOUNT,VIR.BENEF_NAME,")
                l_szXmlQuery.Append("  BENEF_TMP.BENEF_COUNTRY, BENEF_TMP.BENEF_BANK_NAME,")
                l_szXmlQuery.Append("  BENEF_TMP.BENEF_BANK_COUNTRY, BENEF_TMP.BENEF_BIC_CODE,")
                l_szXmlQuery.Append("  BENEF_TMP.BENEF_RIB_TYPE, BENEF_TMP.BENEF_TOWN,")
                l_szXmlQuery.Append("  BENEF_TMP.BENEF_BANK_TOWN, BENEF_TMP.BENEF_LABEL,")
                l_szXmlQuery.Append("  BENEF_TMP.BENEF_RIB")
                l_szXmlQuery.Append("  from CAT_TRANS_PAY,CPTE,REMISE,VIR ")
                l_szXmlQuery.Append("  left outer join BENEF_TMP on VIR.BENEF_NAME=BENEF_TMP.BENEF_NAME and VIR.IDTRSVIR=BENEF_TMP.IDTRSVIRPROD and VIR.IS_BENEF_NAME_TIERS_OCC=BENEF_TMP.IS_TIERS_OCC")
                l_szXmlQuery.Append(p_strWhere)
                l_szXmlQuery.Append(" AND VIR.IDMANDAT IS NOT NULL AND VIR.STATUS = 20000 AND REMISE.IDREMISE = VIR.IDREMISE AND VIR.VIR_TYPE=6 AND VIR.VPNAME='")
                l_szXmlQuery.Append(Entity_Name)
                l_szXmlQuery.Append("'")

            End If

            l_szXmlOut.Append("<values>")
            l_szXmlOut.Append("<nb_ref><![CDATA[")
            l_szXmlOut.Append(p_strNbRef)
            l_szXmlOut.Append("]]></nb_ref>")
            l_szXmlOut.Append("<nb_ref_rmv><![CDATA[")
            l_szXmlOut.Append(p_strNbRefRmv)
            l_szXmlOut.Append("]]></nb_ref_rmv>")

            l_szXmlOut.Append("<nb_ref_all><![CDATA[")
            l_szXmlOut.Append(p_NbRefAll.Trim)
            l_szXmlOut.Append("]]></nb_ref_all>")

            l_szXmlOut.Append("<nb_ref_rq><![CDATA[")

            'CONSTRUCTION DE LA REQUETE DE BASE DE GESTION DU MASSIF

            l_szXmlRq.Append("SELECT VIR.IDTRSVIR FROM CAT_TRANS_PAY,CPTE,REMISE,VIR ")
            l_szXmlRq.Append(p_strWhere)

            If (String.Compare(p_strType, "1006") = 0) Then

                l_szXmlRq.Append(" AND VIR.IDMANDAT IS NOT NULL AND VIR.STATUS = ")
                l_szXmlRq.Append(l_szStatusInc)
                l_szXmlRq.Append(" AND REMISE.IDREMISE = VIR.IDREMISE AND VIR.VIR_TYPE=6 AND VIR.VPNAME='")
                l_szXmlRq.Append(Entity_Name)
                l_szXmlRq.Append("'")

            ElseIf (String.Compare(p_strType, "2006") = 0) Then

                l_szXmlRq.Append(" AND VIR.IDMANDAT IS NOT NULL AND VIR.STATUS >= 20001 AND VIR.STATUS <= 20007 AND REMISE.IDREMISE = VIR.IDREMISE AND VIR.VIR_TYPE=6 AND VIR.VPNAME='")
                l_szXmlRq.Append(Entity_Name)
                l_szXmlRq.Append("'")

            ElseIf (String.Compare(p_strType, "3006") = 0) Then

                l_szXmlRq.Append(" AND VIR.IDMANDAT IS NOT NULL AND VIR.STATUS = 20000 AND REMISE.IDREMISE = VIR.IDREMISE AND VIR.VIR_TYPE=6 AND VIR.VPNAME='")
                l_szXmlRq.Append(Entity_Name)
                l_szXmlRq.Append("'")
            End If

            l_szXmlOut.Append(TxtToBase64(l_szXmlRq.ToString()))
            l_szXmlOut.Append("]]></nb_ref_rq>")

            l_szXmlOut.Append("</values>")

            'CONSTRUCTION DE LA PAGINATION
            l_szXmlOut.Append(GetPagination(p_strCurrentPage, p_strPageSize, l_szSQLQuery.ToString, l_rsCommand, ""))

            l_rsCommand.CommandText =
                LimiteRow(l_szXmlQuery.ToString, p_strPageSize, p_strCurrentPage, "VIR.IDTRSVIR DESC", Dsn_FiType)

            l_szXmlQuery.Remove(0, l_szXmlQuery.Length)

            'lancer l'execution de la requette
            l_rsResult = l_rsCommand.Execute()

            If (Not l_rsResult.EOF) Then

                l_aryDBValues = l_rsResult.GetRows()
                l_rsResult.Close()
                l_rsResult = Nothing

                l_szXmlOut.Append("<lstinctrs>")

                For l_intCpt = 0 To l_aryDBValues.GetLength(1) - 1

                    l_szXmlOut.Append("<row>")

                    l_szXmlOut.Append("<idremise>")
                    l_szXmlOut.Append(l_aryDBValues.GetValue(0, l_intCpt).ToString())
                    l_szXmlOut.Append("</idremise>")

                    l_szXmlOut.Append("<idtrsvir>")
                    l_szXmlOut.Append(l_aryDBValues.GetValue(1, l_intCpt).ToString())
                    l_szXmlOut.Append("</idtrsvir>")

                    l_szXmlOut.Append("<status>")
                    l_szXmlOut.Append(l_aryDBValues.GetValue(2, l_intCpt).ToString())
                    l_szXmlOut.Append("</status>")

                    l_szXmlOut.Append("<acct_from>")
                    l_szXmlOut.Append(l_aryDBValues.GetValue(3, l_intCpt).ToString())
                    l_szXmlOut.Append("</acct_from>")

                    l_szXmlOut.Append("<reference><![CDATA[")
                    l_szXmlOut.Append(l_aryDBValues.GetValue(4, l_intCpt).ToString())
                    l_szXmlOut.Append("]]></reference>")

                    If (GetThreadLocale() = 1033) Then
                        l_strOpDate = CDate(l_aryDBValues.GetValue(5, l_intCpt)).ToString("MM/dd/yyyy")
                    Else
                        l_strOpDate = CDate(l_aryDBValues.GetValue(5, l_intCpt)).ToString("dd/MM/yyyy")
                    End If

                    l_szXmlOut.Append("<op_date>")
                    l_szXmlOut.Append(l_strOpDate)
                    l_szXmlOut.Append("</op_date>")

                    l_szXmlOut.Append("<amount>")
                    l_szXmlOut.Append(FormatISOAmount(l_aryDBValues.GetValue(7, l_intCpt).ToString(), Math.Round(AmountToDbl(l_aryDBValues.GetValue(6, l_intCpt).ToString()), 3)))
                    l_szXmlOut.Append("</amount>")

                    l_szXmlOut.Append("<currency_amount>")
                    l_szXmlOut.Append(l_aryDBValues.GetValue(7, l_intCpt).ToString())
                    l_szXmlOut.Append("</currency_amount>")

                    l_szXmlOut.Append("<payeur><![CDATA[")
                    l_szXmlOut.Append(l_aryDBValues.GetValue(8, l_intCpt).ToString())
                    l_szXmlOut.Append("]]></payeur>")

                    l_szXmlOut.Append("<FormatToolTipPay>")

                    l_szXmlOut.Append("<benef_country><![CDATA[")
                    l_szXmlOut.Append(l_aryDBValues.GetValue(9, l_intCpt).ToString())
                    l_szXmlOut.Append("]]></benef_country>")

                    l_szXmlOut.Append("<benef_bank_name><![CDATA[")
                    l_szXmlOut.Append(l_aryDBValues.GetValue(10, l_intCpt).ToString())
                    l_szXmlOut.Append("]]></benef_bank_name>")

                    l_szXmlOut.Append("<benef_bank_country><![CDATA[")
                    l_szXmlOut.Append(l_aryDBValues.GetValue(11, l_intCpt).ToString())
                    l_szXmlOut.Append("]]></benef_bank_country>")

                    l_szXmlOut.Append("<benef_bic_code><![CDATA[")
                    l_szXmlOut.Append(l_aryDBValues.GetValue(12, l_intCpt).ToString())
                    l_szXmlOut.Append("]]></benef_bic_code>")

                    l_szXmlOut.Append("<benef_rib_type>")
                    l_szXmlOut.Append(l_aryDBValues.GetValue(13, l_intCpt).ToString())
                    l_szXmlOut.Append("</benef_rib_type>")

                    l_szXmlOut.Append("<benef_town><![CDATA[")
                    l_szXmlOut.Append(l_aryDBValues.GetValue(14, l_intCpt).ToString())
                    l_szXmlOut.Append("]]></benef_town>")

                    l_szXmlOut.Append("<benef_bank_town><![CDATA[")
                    l_szXmlOut.Append(l_aryDBValues.GetValue(15, l_intCpt).ToString())
                    l_szXmlOut.Append("]]></benef_bank_town>")

                    l_szXmlOut.Append("<benef_label><![CDATA[")
                    l_szXmlOut.Append(l_aryDBValues.GetValue(16, l_intCpt).ToString())
                    l_szXmlOut.Append("]]></benef_label>")

                    l_szXmlOut.Append("<benef_rib><![CDATA[")
                    l_szXmlOut.Append(l_aryDBValues.GetValue(17, l_intCpt).ToString())
                    l_szXmlOut.Append("]]></benef_rib>")

                    l_szXmlOut.Append("</FormatToolTipPay>")

                    l_szXmlOut.Append("</row>")
                Next

                l_szXmlOut.Append("</lstinctrs>")
            Else
                l_rsResult = Nothing
            End If

            l_rsCommand = Nothing

            'Libérer les objets de travail (ADO)
            l_cnDbConnection.Close()
            l_cnDbConnection = Nothing

            ImplLstIncTrs = l_szXmlOut.ToString

        Catch ex As Exception
            'Libérer les objets de travail (ADO)
            FreeDbContext(l_rsResult, l_rsCommand, l_cnDbConnection, 0)

            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException(("[30516]" + (ex.Message + ("<!--" + (ex.StackTrace + "-->")))))
            Else
                RaiseComException(("[30516]" + ex.Message))
            End If
        Finally
            l_szSQLQuery = Nothing
            l_szXmlQuery = Nothing
            l_szXmlOut = Nothing
            l_szXmlRq = Nothing
            l_szStatusInc = Nothing
        End Try

    End Function

    Public Sub ImplSignalInc(ByRef p_oValues As REQUESTDATA)

        Dim l_szSQLQuery As New StringBuilder("", 1024)
        Dim l_strNbRef As String = ""
        Dim l_strNbRefRmv As String = ""
        Dim l_strNbRefAll As String = ""
        Dim l_strNbRefRq As String = ""
        Dim l_strMotifInc As String = ""
        Dim l_szDateInc As String
        Dim l_szXmlDateInc As New StringBuilder("", 50)
        Dim p_szIdTrs As New StringBuilder("", 2048)

        Dim l_aryIdTrs() As String = Nothing

        Dim l_cnDbConnection As Connection = New Connection
        Dim l_rsCommand As Command = New Command
        Dim l_intCptTable As Integer
        Dim l_intCptRow As Integer
        Dim l_arySplitRow() As String

        Dim l_intCloseCPT As Integer = 0
        Dim l_strPage As String = Nothing
        Dim l_rsResult As Recordset = Nothing

        Dim l_szStatusInc As String = "2002"

        Try
            InitCommand(l_rsCommand, True)
            With l_cnDbConnection
                .CursorLocation = CursorLocationEnum.adUseClient
                .Open(Dsn_Fi)
            End With
            InitConnection(l_cnDbConnection)
            'positionnement sur le bon contexte de DB (FI)
            l_rsCommand.ActiveConnection = l_cnDbConnection
            l_szSQLQuery.Append("SELECT SIGNALINC FROM GESTION_REGLE WHERE VPNAME = '")
            l_szSQLQuery.Append(Entity_Name)
            l_szSQLQuery.Append("'")
            l_rsCommand.CommandText = l_szSQLQuery.ToString()
            l_szSQLQuery.Remove(0, l_szSQLQuery.Length)
            l_rsResult = l_rsCommand.Execute()
            If (Not l_rsResult.EOF) Then
                If ((CInt(l_rsResult("SIGNALINC").Value) = 0)) Then
                    l_szStatusInc = "8"
                End If
            End If
            l_rsResult.Close()
            l_rsResult = Nothing
            If (p_oValues.Item("page") IsNot Nothing) Then
                l_strPage = p_oValues.Item("page").ToString
            End If
            If (p_oValues.Item("NB_REF") IsNot Nothing) Then
                l_strNbRef = p_oValues.Item("NB_REF").ToString
            End If
            If (p_oValues.Item("NB_REF_RMV") IsNot Nothing) Then
                l_strNbRefRmv = p_oValues.Item("NB_REF_RMV").ToString
            End If
            If (p_oValues.Item("NB_REF_ALL") IsNot Nothing) Then
                l_strNbRefAll = p_oValues.Item("NB_REF_ALL").ToString
            End If
            If (p_oValues.Item("NB_REF_RQ") IsNot Nothing) Then
                l_strNbRefRq = Base64ToTxt(p_oValues.Item("NB_REF_RQ").ToString)
            End If
            If (p_oValues.Item("MOTIFINC") IsNot Nothing) Then
                l_strMotifInc = p_oValues.Item("MOTIFINC").ToString
            End If
            If (p_oValues.Item("DATEINC") IsNot Nothing) Then
                l_szXmlDateInc.Append("{ts '")
                'conversion de la date en base sql
                'la date provient du controle SAB (le séparateur est un / ...)

                'on détermine le format de sortie de la date (US/FR)
                l_szDateInc = p_oValues.Item("DATEINC").ToString()
                l_arySplitRow = l_szDateInc.Split("/"c)
                l_arySplitRow(0) = Integer.Parse(l_arySplitRow(0)).ToString()
                l_arySplitRow(1) = Integer.Parse(l_arySplitRow(1)).ToString()
                l_arySplitRow(2) = Integer.Parse(l_arySplitRow(2)).ToString()
                l_szXmlDateInc.Append(l_arySplitRow(2))
                l_szXmlDateInc.Append("-")
                If (GetThreadLocale() = 1033) Then
                    'US format
                    If (l_arySplitRow(0).Length = 1) Then
                        l_szXmlDateInc.Append("0")
                    End If
                    l_szXmlDateInc.Append(l_arySplitRow(0))
                    l_szXmlDateInc.Append("-")
                    If (l_arySplitRow(1).Length = 1) Then
                        l_szXmlDateInc.Append("0")
                    End If
                    l_szXmlDateInc.Append(l_arySplitRow(1))
                Else
                    'fr/other format 
                    If (l_arySplitRow(1).Length = 1) Then
                        l_szXmlDateInc.Append("0")
                    End If
                    l_szXmlDateInc.Append(l_arySplitRow(1))
                    l_szXmlDateInc.Append("-")
                    If (l_arySplitRow(0).Length = 1) Then
                        l_szXmlDateInc.Append("0")
                    End If
                    l_szXmlDateInc.Append(l_arySplitRow(0))
                End If
                l_szXmlDateInc.Append(" 00:00:00'}")
            Else
                l_szXmlDateInc.Append("NULL")
            End If

            goAsyncMode(l_strNbRefAll, l_strNbRefRq, l_strNbRefRmv, l_strNbRef, p_szIdTrs, l_aryIdTrs, l_rsCommand, "VIR", "VIR.IDTRSVIR", "", False)

            'DEBUT DE LA TRANSACTION
            l_intCloseCPT = l_cnDbConnection.BeginTrans()
            If (String.Compare(l_strNbRefAll, "ALL") = 0) Then
                If (Not String.IsNullOrEmpty(l_strNbRefRq)) Then
                    l_szSQLQuery.Append("INSERT INTO STATUS_VIR (IDTRSVIR,STATUS,STATUS_DATE,STATUS_VUNAME,STATUS_FULLVUNAME,CAUSE) SELECT IDTRSVIR,20000,{fn now()},'")
                    l_szSQLQuery.Append(User_Name)
                    l_szSQLQuery.Append("',N'")
                    l_szSQLQuery.Append(FullUser_Name.Replace("'", "''"))
                    l_szSQLQuery.Append("',N'")
                    l_szSQLQuery.Append(l_strMotifInc.Replace("'", "''"))
                    l_szSQLQuery.Append("' FROM VIR ")
                    l_szSQLQuery.Append(" WHERE VIR.STATUS = ")
                    l_szSQLQuery.Append(l_szStatusInc)
                    l_szSQLQuery.Append(" AND VIR.IDTRSVIR in (")
                    l_szSQLQuery.Append(l_strNbRefRq)
                    l_szSQLQuery.Append(") AND VIR.VPNAME = '")
                    l_szSQLQuery.Append(Entity_Name)
                    l_szSQLQuery.Append("' ")
                    If (p_szIdTrs.Length <> 0) Then
                        l_szSQLQuery.Append(" and VIR.IDTRSVIR not in (")
                        If (String.Compare(l_strPage, "signalincfile") = 0) Then
                            l_szSQLQuery.Append("SELECT PAYCORRID.IDTRSVIR FROM PAYCORRID WHERE PAYCORRID.IDFIC in (")
                            l_szSQLQuery.Append(p_szIdTrs.ToString())
                            l_szSQLQuery.Append(")")
                        ElseIf (String.Compare(l_strPage, "signalincrm") = 0) Then
                            l_szSQLQuery.Append("SELECT VIR.IDTRSVIR FROM VIR,REMISE WHERE VIR.IDREMISE = REMISE.IDREMISE AND REMISE.IDREMISE IN (")
                            l_szSQLQuery.Append(p_szIdTrs.ToString())
                            l_szSQLQuery.Append(")")
                        ElseIf (String.Compare(l_strPage, "signalinctrs") = 0) Then
                            l_szSQLQuery.Append(p_szIdTrs.ToString())
                        End If
                        l_szSQLQuery.Append(")")
                    End If
                    l_rsCommand.CommandText = l_szSQLQuery.ToString()
                    l_szSQLQuery.Remove(0, l_szSQLQuery.Length)
                    l_rsCommand.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

                    l_szSQLQuery.Append("UPDATE VIR SET STATUS = 20000, RTRN_MOTIFINC = N'")
                    l_szSQLQuery.Append(l_strMotifInc.Replace("'", "''"))
                    l_szSQLQuery.Append("', RTRN_DATEINC = ")
                    l_szSQLQuery.Append(l_szXmlDateInc.ToString())
                    l_szSQLQuery.Append(", STATUS_VUNAME = '")
                    l_szSQLQuery.Append(User_Name)
                    l_szSQLQuery.Append("',STATUS_FULLVUNAME = N'")
                    l_szSQLQuery.Append(FullUser_Name.Replace("'", "''"))
                    l_szSQLQuery.Append("'")
                    l_szSQLQuery.Append(" WHERE VIR.STATUS = ")
                    l_szSQLQuery.Append(l_szStatusInc)
                    l_szSQLQuery.Append(" AND VIR.IDTRSVIR in (")
                    l_szSQLQuery.Append(l_strNbRefRq)
                    l_szSQLQuery.Append(") AND VIR.VPNAME = '")
                    l_szSQLQuery.Append(Entity_Name)
                    l_szSQLQuery.Append("' ")
                    If (p_szIdTrs.Length <> 0) Then
                        l_szSQLQuery.Append(" and VIR.IDTRSVIR not in (")
                        If (String.Compare(l_strPage, "signalincfile") = 0) Then
                            l_szSQLQuery.Append("SELECT PAYCORRID.IDTRSVIR FROM PAYCORRID WHERE PAYCORRID.IDFIC in (")
                            l_szSQLQuery.Append(p_szIdTrs.ToString())
                            l_szSQLQuery.Append(")")
                        ElseIf (String.Compare(l_strPage, "signalincrm") = 0) Then
                            l_szSQLQuery.Append("SELECT VIR.IDTRSVIR FROM VIR,REMISE WHERE VIR.IDREMISE = REMISE.IDREMISE AND REMISE.IDREMISE IN (")
                            l_szSQLQuery.Append(p_szIdTrs.ToString())
                            l_szSQLQuery.Append(")")
                        ElseIf (String.Compare(l_strPage, "signalinctrs") = 0) Then
                            l_szSQLQuery.Append(p_szIdTrs.ToString())
                        End If
                        l_szSQLQuery.Append(")")
                    End If
                    l_rsCommand.CommandText = l_szSQLQuery.ToString()
                    l_szSQLQuery.Remove(0, l_szSQLQuery.Length)
                    l_rsCommand.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                End If
            Else
                For l_intCptTable = 1 To l_aryIdTrs.GetLength(0) - 1
                    l_intCptRow = l_aryIdTrs(l_intCptTable).IndexOf("="c)
                    If (p_szIdTrs.Length = 0) Then
                        p_szIdTrs.Append(l_aryIdTrs(l_intCptTable).Substring(l_intCptRow + 1, l_aryIdTrs(l_intCptTable).Length - 1 - l_intCptRow))
                    Else
                        p_szIdTrs.Append(",")
                        p_szIdTrs.Append(l_aryIdTrs(l_intCptTable).Substring(l_intCptRow + 1, l_aryIdTrs(l_intCptTable).Length - 1 - l_intCptRow))
                    End If
                    If (p_szIdTrs.Length > 2500 Or l_intCptTable = l_aryIdTrs.GetLength(0) - 1) Then
                        l_szSQLQuery.Append("INSERT INTO STATUS_VIR (IDTRSVIR,STATUS,STATUS_DATE,STATUS_VUNAME,STATUS_FULLVUNAME,CAUSE) SELECT IDTRSVIR,20000,{fn now()},'")
                        l_szSQLQuery.Append(User_Name)
                        l_szSQLQuery.Append("',N'")
                        l_szSQLQuery.Append(FullUser_Name.Replace("'", "''"))
                        l_szSQLQuery.Append("',N'")
                        l_szSQLQuery.Append(l_strMotifInc.Replace("'", "''"))
                        l_szSQLQuery.Append("' FROM VIR ")
                        l_szSQLQuery.Append(" WHERE VIR.STATUS = ")
                        l_szSQLQuery.Append(l_szStatusInc)
                        l_szSQLQuery.Append(" AND VIR.IDTRSVIR in (")
                        If (String.Compare(l_strPage, "signalincfile") = 0) Then
                            l_szSQLQuery.Append("SELECT PAYCORRID.IDTRSVIR FROM PAYCORRID WHERE PAYCORRID.IDFIC in (")
                            l_szSQLQuery.Append(p_szIdTrs.ToString())
                            l_szSQLQuery.Append(")")
                        ElseIf (String.Compare(l_strPage, "signalincrm") = 0) Then
                            l_szSQLQuery.Append("SELECT VIR.IDTRSVIR FROM VIR,REMISE WHERE VIR.IDREMISE = REMISE.IDREMISE AND REMISE.IDREMISE IN (")
                            l_szSQLQuery.Append(p_szIdTrs.ToString())
                            l_szSQLQuery.Append(")")
                        ElseIf (String.Compare(l_strPage, "signalinctrs") = 0) Then
                            l_szSQLQuery.Append(p_szIdTrs.ToString())
                        End If
                        l_szSQLQuery.Append(") AND VIR.VPNAME = '")
                        l_szSQLQuery.Append(Entity_Name)
                        l_szSQLQuery.Append("' ")
                        l_rsCommand.CommandText = l_szSQLQuery.ToString()
                        l_szSQLQuery.Remove(0, l_szSQLQuery.Length)
                        l_rsCommand.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

                        l_szSQLQuery.Append("UPDATE VIR SET STATUS = 20000, RTRN_MOTIFINC = N'")
                        l_szSQLQuery.Append(l_strMotifInc.Replace("'", "''"))
                        l_szSQLQuery.Append("', RTRN_DATEINC = ")
                        l_szSQLQuery.Append(l_szXmlDateInc.ToString())
                        l_szSQLQuery.Append(", STATUS_VUNAME = '")
                        l_szSQLQuery.Append(User_Name)
                        l_szSQLQuery.Append("',STATUS_FULLVUNAME = N'")
                        l_szSQLQuery.Append(FullUser_Name.Replace("'", "''"))
                        l_szSQLQuery.Append("'")
                        l_szSQLQuery.Append(" WHERE VIR.STATUS = ")
                        l_szSQLQuery.Append(l_szStatusInc)
                        l_szSQLQuery.Append(" AND VIR.IDTRSVIR in (")
                        If (String.Compare(l_strPage, "signalincfile") = 0) Then
                            l_szSQLQuery.Append("SELECT PAYCORRID.IDTRSVIR FROM PAYCORRID WHERE PAYCORRID.IDFIC in (")
                            l_szSQLQuery.Append(p_szIdTrs.ToString())
                            l_szSQLQuery.Append(")")
                        ElseIf (String.Compare(l_strPage, "signalincrm") = 0) Then
                            l_szSQLQuery.Append("SELECT VIR.IDTRSVIR FROM VIR,REMISE WHERE VIR.IDREMISE = REMISE.IDREMISE AND REMISE.IDREMISE IN (")
                            l_szSQLQuery.Append(p_szIdTrs.ToString())
                            l_szSQLQuery.Append(")")
                        ElseIf (String.Compare(l_strPage, "signalinctrs") = 0) Then
                            l_szSQLQuery.Append(p_szIdTrs.ToString())
                        End If
                        l_szSQLQuery.Append(") AND VIR.VPNAME = '")
                        l_szSQLQuery.Append(Entity_Name)
                        l_szSQLQuery.Append("' ")
                        l_rsCommand.CommandText = l_szSQLQuery.ToString()
                        l_szSQLQuery.Remove(0, l_szSQLQuery.Length)
                        l_rsCommand.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                        p_szIdTrs.Remove(0, p_szIdTrs.Length)
                    End If
                Next
            End If

            'FIN DE LA TRANSACTION
            l_cnDbConnection.CommitTrans()

            'Libérer les objets de travail (ADO)
            l_rsCommand = Nothing
            l_cnDbConnection.Close()
            l_cnDbConnection = Nothing
        Catch ex As Exception
            'Libérer les objets de travail (ADO)
            FreeDbContext(l_rsResult, l_rsCommand, l_cnDbConnection, l_intCloseCPT)

            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException(("[30517]" + (ex.Message + ("<!--" + (ex.StackTrace + "-->")))))
            Else
                RaiseComException(("[30517]" + ex.Message))
            End If
        Finally
            l_szSQLQuery = Nothing
            p_szIdTrs = Nothing
            l_szXmlDateInc = Nothing
            l_szStatusInc = Nothing
            l_strNbRef = Nothing
            l_strNbRefRmv = Nothing
            l_strNbRefAll = Nothing
            l_strNbRefRq = Nothing
            l_strPage = Nothing
        End Try

    End Sub

End Class
