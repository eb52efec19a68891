' Checks the payment rows of one bank file (DTSAFBANKFILECP, selected by FILE_ID) against the
' current entity's local white list (BENEF_TYPELIST = 1) and black list (BENEF_TYPELIST = 2), and
' builds a reason text from a TRUSTPAIR check response. Each list check runs a series of UPDATE
' statements on the same ADODB command. A matching row gets AFANOID = 1 and an anomaly code
' appended to AFANODESC. Any statement that touches a row raises the caller's anomaly flag. Each
' statement binds FILE_ID as its only parameter and removes it afterwards, so the next statement
' starts with an empty parameter list.
Imports System.Data.SqlTypes
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates

Imports DTSCOMMONPAY
Imports fcs.implementation.Batch
Imports fcs.implementation.eBics
Imports SevenZip

Public Class ImplCTRLPAY
    Inherits BASE

#Region "Actions"
    ''' <summary>
    ''' Flags white-list anomalies 100, 101, 102 and, when a delay is configured, 103. p_blnFindAno
    ''' is only ever set to True and never reset, so a True passed in by the caller stays True.
    ''' </summary>
    Private Sub m_CtrlLocalWhiteList(ByRef p_oCmd As ADODB.Command, p_strFileId As String, ByRef p_blnFindAno As Boolean)
        Dim oAffectedRows As Object = Nothing
        Dim oRs As ADODB.Recordset = Nothing
        Dim nNBHOUR As Integer = -1

        'TREATEMENT ENABLED ONLY WITH WHITE LIST IDENTIFIER
        p_oCmd.CommandText = "UPDATE DTSAFBANKFILECP SET AFANOID = 1, AFANODESC = CASE WHEN AFANODESC IS NULL THEN N'100' ELSE CONCAT(AFANODESC,N';100') END" +
                         " WHERE NOT EXISTS (SELECT DTSPAYBENEF.BENEF_NAME FROM DTSPAYBENEF WHERE" +
                         " (DTSPAYBENEF.BENEF_RIB LIKE  DTSAFBANKFILECP.CREDITOR_ACCOUNT + '%' OR DTSAFBANKFILECP.CREDITOR_ACCOUNT LIKE '%' + DTSPAYBENEF.BENEF_RIB + '%' ) AND DTSPAYBENEF.BENEF_TYPELIST = 1 AND DTSPAYBENEF.VPNAME = '" + Replace(Entity_Name, "'", "''") + "')" +
                         " AND NOT EXISTS (SELECT DTSPAYBENEFCPTE.BENEF_NAME FROM DTSPAYBENEF,DTSPAYBENEFCPTE WHERE" +
                         " DTSAFBANKFILECP.CREDITOR_ACCOUNT LIKE '%' + DTSPAYBENEFCPTE.BENEF_RIB AND DTSPAYBENEF.BENEF_TYPELIST = 1 AND DTSPAYBENEF.BENEF_NAME = DTSPAYBENEFCPTE.BENEF_NAME AND DTSPAYBENEF.VPNAME = DTSPAYBENEFCPTE.VPNAME " +
                         " AND DTSPAYBENEF.VPNAME = '" + Replace(Entity_Name, "'", "''") + "')" +
                         " AND DTSAFBANKFILECP.FILE_ID = ?"
        ' The 37-character fixed-length parameter fills the single '?'. It must be deleted after
        ' Execute, or the next statement would carry two parameters for one placeholder.
        p_oCmd.Parameters.Append(p_oCmd.CreateParameter("FILE_ID", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, 37, p_strFileId))
        p_oCmd.Execute(oAffectedRows, Type.Missing, ADODB.ExecuteOptionEnum.adExecuteNoRecords)

        ' Execute puts the number of updated rows in oAffectedRows. Any positive count means at
        ' least one row of the file was flagged.
        If CInt(oAffectedRows.ToString) > 0 Then
            'FIND ANOMALY
            p_blnFindAno = True
        End If
        p_oCmd.Parameters.Delete("FILE_ID")

        ' Code 101 compares only the creditor name with the white-list labels. The account plays
        ' no part here.
        p_oCmd.CommandText = "UPDATE DTSAFBANKFILECP SET AFANOID = 1, AFANODESC = CASE WHEN AFANODESC IS NULL THEN N'101' ELSE CONCAT(AFANODESC,N';101') END" +
                         " WHERE DTSAFBANKFILECP.CREDITOR_NAME NOT IN (SELECT DTSPAYBENEF.BENEF_LABEL FROM DTSPAYBENEF WHERE DTSPAYBENEF.BENEF_TYPELIST = 1 AND DTSPAYBENEF.VPNAME = '" + Replace(Entity_Name, "'", "''") + "')" +
                         " AND DTSAFBANKFILECP.FILE_ID = ?"
        p_oCmd.Parameters.Append(p_oCmd.CreateParameter("FILE_ID", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, 37, p_strFileId))
        p_oCmd.Execute(oAffectedRows, Type.Missing, ADODB.ExecuteOptionEnum.adExecuteNoRecords)
        If CInt(oAffectedRows.ToString) > 0 Then
            'FIND ANOMALY
            p_blnFindAno = True
        End If
        p_oCmd.Parameters.Delete("FILE_ID")

        ' Code 102 needs one white-list entry that matches both the account (in either of the ways
        ' used for 100) and the name. A row whose account and name are each listed, but under
        ' different entries, passes 100 and 101 yet gets 102.
        p_oCmd.CommandText = "UPDATE DTSAFBANKFILECP SET AFANOID = 1, AFANODESC = CASE WHEN AFANODESC IS NULL THEN N'102' ELSE CONCAT(AFANODESC,N';102') END" +
                         " WHERE NOT EXISTS(SELECT DTSPAYBENEF.BENEF_NAME FROM DTSPAYBENEF WHERE" +
                         " (DTSPAYBENEF.BENEF_RIB LIKE  DTSAFBANKFILECP.CREDITOR_ACCOUNT + '%' OR DTSAFBANKFILECP.CREDITOR_ACCOUNT LIKE '%' + DTSPAYBENEF.BENEF_RIB + '%' ) AND DTSAFBANKFILECP.CREDITOR_NAME = DTSPAYBENEF.BENEF_LABEL AND DTSPAYBENEF.BENEF_TYPELIST = 1" +
                         " AND DTSPAYBENEF.VPNAME = '" + Replace(Entity_Name, "'", "''") + "')" +
                         " AND NOT EXISTS(SELECT DTSPAYBENEF.BENEF_NAME FROM DTSPAYBENEF,DTSPAYBENEFCPTE WHERE" +
                         " DTSAFBANKFILECP.CREDITOR_ACCOUNT LIKE '%' + DTSPAYBENEFCPTE.BENEF_RIB AND DTSAFBANKFILECP.CREDITOR_NAME = DTSPAYBENEF.BENEF_LABEL AND DTSPAYBENEF.BENEF_TYPELIST = 1 AND DTSPAYBENEF.BENEF_NAME = DTSPAYBENEFCPTE.BENEF_NAME AND DTSPAYBENEF.VPNAME = DTSPAYBENEFCPTE.VPNAME " +
                         " AND DTSPAYBENEF.VPNAME = '" + Replace(Entity_Name, "'", "''") + "' )" +
                         " AND DTSAFBANKFILECP.FILE_ID = ?"
        p_oCmd.Parameters.Append(p_oCmd.CreateParameter("FILE_ID", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, 37, p_strFileId))
        p_oCmd.Execute(oAffectedRows, Type.Missing, ADODB.ExecuteOptionEnum.adExecuteNoRecords)
        If CInt(oAffectedRows.ToString) > 0 Then
            'FIND ANOMALY
            p_blnFindAno = True
        End If
        p_oCmd.Parameters.Delete("FILE_ID")

        'CR 3513
        p_oCmd.CommandText = "select" +
                                " CASE WHEN D2.TVARCHAR = 'DAY' THEN CAST(D1.TVARCHAR AS INTEGER) * 24 ELSE CAST(D1.TVARCHAR AS INTEGER) END AS NUMHOUR" +
                                " from DTSAFPROC_EXEC,DTSPAYPROC_TASK LEFT OUTER JOIN DTSPAYPROC_TASK_DATA D1 ON DTSPAYPROC_TASK.IDTASK = D1.IDTASK AND D1.DATANAME = 'WHITELISTSINCENB' " +
                                "LEFT OUTER JOIN DTSPAYPROC_TASK_DATA D2 ON DTSPAYPROC_TASK.IDTASK = D2.IDTASK AND D2.DATANAME = 'WHITELISTSINCETYPE'" +
                                " WHERE DTSAFPROC_EXEC.IDPROC = DTSPAYPROC_TASK.IDPROC AND DTSPAYPROC_TASK.TASKTYPE = 1" +
                                " AND DTSAFPROC_EXEC.FILE_ID = ?"
        p_oCmd.Parameters.Append(p_oCmd.CreateParameter("FILE_ID", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, 37, p_strFileId))
        oRs = p_oCmd.Execute(Type.Missing, Type.Missing, ADODB.CommandTypeEnum.adCmdUnspecified)
        ' The parameter is removed before the recordset is read, so the code 103 statement can
        ' append its own FILE_ID.
        p_oCmd.Parameters.Delete("FILE_ID")
        If Not oRs.EOF Then
            ' Only the first row is used. If there is no row or the number is NULL, nNBHOUR stays
            ' -1 and check 103 is skipped.
            nNBHOUR = If(oRs.Fields("NUMHOUR").Value Is DBNull.Value, -1, CInt(oRs.Fields("NUMHOUR").Value))
        End If
        oRs.Close()
        oRs = Nothing
        ' A delay of 0 lets entries of any age count, so check 103 then flags the same rows as
        ' 102.
        If nNBHOUR >= 0 Then
            'CR3278
            If Dsn_FiType = 1 Then
                ' Code 103 repeats the 102 match but counts only entries whose BENEF_TYPELISTDATE
                ' is at least nNBHOUR hours old. The integer is written into the SQL text, so it
                ' is the same in both subqueries.
                p_oCmd.CommandText = "UPDATE DTSAFBANKFILECP SET AFANOID = 1, AFANODESC = CASE WHEN AFANODESC IS NULL THEN N'103' ELSE CONCAT(AFANODESC,N';103') END" +
                    " WHERE NOT EXISTS(SELECT DTSPAYBENEF.BENEF_NAME FROM DTSPAYBENEF WHERE DATEDIFF(hour,DTSPAYBENEF.BENEF_TYPELISTDATE,getdate()) >= " + CStr(nNBHOUR) + " AND " +
                     "(DTSPAYBENEF.BENEF_RIB LIKE  DTSAFBANKFILECP.CREDITOR_ACCOUNT + '%' OR DTSAFBANKFILECP.CREDITOR_ACCOUNT LIKE '%' + DTSPAYBENEF.BENEF_RIB + '%' ) AND DTSAFBANKFILECP.CREDITOR_NAME = DTSPAYBENEF.BENEF_LABEL AND DTSPAYBENEF.BENEF_TYPELIST = 1" +
                     " AND DTSPAYBENEF.VPNAME = '" + Replace(Entity_Name, "'", "''") + "')" +
                     " AND NOT EXISTS(SELECT DTSPAYBENEF.BENEF_NAME FROM DTSPAYBENEF,DTSPAYBENEFCPTE WHERE DATEDIFF(hour,DTSPAYBENEF.BENEF_TYPELISTDATE,getdate()) >= " + CStr(nNBHOUR) + " AND" +
                     " DTSAFBANKFILECP.CREDITOR_ACCOUNT LIKE '%' + DTSPAYBENEFCPTE.BENEF_RIB AND DTSAFBANKFILECP.CREDITOR_NAME = DTSPAYBENEF.BENEF_LABEL AND DTSPAYBENEF.BENEF_TYPELIST = 1 AND DTSPAYBENEF.BENEF_NAME = DTSPAYBENEFCPTE.BENEF_NAME AND DTSPAYBENEF.VPNAME = DTSPAYBENEFCPTE.VPNAME " +
                     " AND DTSPAYBENEF.VPNAME = '" + Replace(Entity_Name, "'", "''") + "' )" +
                     " AND DTSAFBANKFILECP.FILE_ID = ?"
            Else
                p_oCmd.CommandText = "UPDATE DTSAFBANKFILECP SET AFANOID = 1, AFANODESC = CASE WHEN AFANODESC IS NULL THEN N'103' ELSE CONCAT(AFANODESC,N';103') END" +
                    " WHERE NOT EXISTS(SELECT DTSPAYBENEF.BENEF_NAME FROM DTSPAYBENEF WHERE (sysdate-DTSPAYBENEF.BENEF_TYPELISTDATE)*24 >= " + CStr(nNBHOUR) + " AND " +
                     "(DTSPAYBENEF.BENEF_RIB LIKE  DTSAFBANKFILECP.CREDITOR_ACCOUNT + '%' OR DTSAFBANKFILECP.CREDITOR_ACCOUNT LIKE '%' + DTSPAYBENEF.BENEF_RIB + '%' ) AND DTSAFBANKFILECP.CREDITOR_NAME = DTSPAYBENEF.BENEF_LABEL AND DTSPAYBENEF.BENEF_TYPELIST = 1" +
                     " AND DTSPAYBENEF.VPNAME = '" + Replace(Entity_Name, "'", "''") + "')" +
                     " AND NOT EXISTS(SELECT DTSPAYBENEF.BENEF_NAME FROM DTSPAYBENEF,DTSPAYBENEFCPTE WHERE (sysdate-DTSPAYBENEF.BENEF_TYPELISTDATE)*24 >= " + CStr(nNBHOUR) + " AND" +
                     " DTSAFBANKFILECP.CREDITOR_ACCOUNT LIKE '%' + DTSPAYBENEFCPTE.BENEF_RIB AND DTSAFBANKFILECP.CREDITOR_NAME = DTSPAYBENEF.BENEF_LABEL AND DTSPAYBENEF.BENEF_TYPELIST = 1 AND DTSPAYBENEF.BENEF_NAME = DTSPAYBENEFCPTE.BENEF_NAME AND DTSPAYBENEF.VPNAME = DTSPAYBENEFCPTE.VPNAME " +
                     " AND DTSPAYBENEF.VPNAME = '" + Replace(Entity_Name, "'", "''") + "' )" +
                     " AND DTSAFBANKFILECP.FILE_ID = ?"
            End If
            p_oCmd.Parameters.Append(p_oCmd.CreateParameter("FILE_ID", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, 37, p_strFileId))
            p_oCmd.Execute(oAffectedRows, Type.Missing, ADODB.ExecuteOptionEnum.adExecuteNoRecords)
            If CInt(oAffectedRows.ToString) > 0 Then
                'FIND ANOMALY
                p_blnFindAno = True
            End If
            p_oCmd.Parameters.Delete("FILE_ID")
        End If
    End Sub

    ''' <summary>
    ''' Mirrors the white-list checks with BENEF_TYPELIST = 2 and EXISTS in place of NOT EXISTS,
    ''' flagging codes 200, 201 and 202. These codes go into the same AFANODESC, so a row can carry
    ''' white-list and black-list codes together.
    ''' </summary>
    Private Sub m_CtrlLocalBlackList(ByRef p_oCmd As ADODB.Command, p_strFileId As String, ByRef p_blnFindAno As Boolean)
        Dim oAffectedRows As Object = Nothing

        'TREATEMENT ENABLED ONLY WITH BLACK LIST IDENTIFIER
        p_oCmd.CommandText = "UPDATE DTSAFBANKFILECP SET AFANOID = 1, AFANODESC = CASE WHEN AFANODESC IS NULL THEN N'200' ELSE CONCAT(AFANODESC,N';200') END" +
                         " WHERE (EXISTS(SELECT DTSPAYBENEF.BENEF_NAME FROM DTSPAYBENEF WHERE" +
                         " (DTSPAYBENEF.BENEF_RIB LIKE  DTSAFBANKFILECP.CREDITOR_ACCOUNT + '%' OR DTSAFBANKFILECP.CREDITOR_ACCOUNT LIKE '%' + DTSPAYBENEF.BENEF_RIB + '%' ) AND DTSPAYBENEF.BENEF_TYPELIST = 2 AND DTSPAYBENEF.VPNAME = '" + Replace(Entity_Name, "'", "''") + "')" +
                         " OR EXISTS(SELECT DTSPAYBENEFCPTE.BENEF_NAME FROM DTSPAYBENEF,DTSPAYBENEFCPTE WHERE" +
                         " DTSAFBANKFILECP.CREDITOR_ACCOUNT LIKE '%' + DTSPAYBENEFCPTE.BENEF_RIB AND DTSPAYBENEF.BENEF_TYPELIST = 2 AND DTSPAYBENEF.BENEF_NAME = DTSPAYBENEFCPTE.BENEF_NAME AND DTSPAYBENEF.VPNAME = DTSPAYBENEFCPTE.VPNAME " +
                         " AND DTSPAYBENEF.VPNAME = '" + Replace(Entity_Name, "'", "''") + "'))" +
                         " AND DTSAFBANKFILECP.FILE_ID = ?"
        p_oCmd.Parameters.Append(p_oCmd.CreateParameter("FILE_ID", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, 37, p_strFileId))
        p_oCmd.Execute(oAffectedRows, Type.Missing, ADODB.ExecuteOptionEnum.adExecuteNoRecords)

        If CInt(oAffectedRows.ToString) > 0 Then
            'FIND ANOMALY
            p_blnFindAno = True
        End If
        p_oCmd.Parameters.Delete("FILE_ID")

        ' Code 201 is set when the creditor name equals the label of any black-list entry of this
        ' entity, whatever the account.
        p_oCmd.CommandText = "UPDATE DTSAFBANKFILECP SET AFANOID = 1, AFANODESC = CASE WHEN AFANODESC IS NULL THEN N'201' ELSE CONCAT(AFANODESC,N';201') END" +
                         " WHERE EXISTS(SELECT DTSPAYBENEF.BENEF_NAME FROM DTSPAYBENEF WHERE DTSPAYBENEF.BENEF_TYPELIST = 2 AND DTSPAYBENEF.VPNAME = '" + Replace(Entity_Name, "'", "''") + "' AND DTSAFBANKFILECP.CREDITOR_NAME = DTSPAYBENEF.BENEF_LABEL)" +
                         " AND DTSAFBANKFILECP.FILE_ID = ?"
        p_oCmd.Parameters.Append(p_oCmd.CreateParameter("FILE_ID", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, 37, p_strFileId))
        p_oCmd.Execute(oAffectedRows, Type.Missing, ADODB.ExecuteOptionEnum.adExecuteNoRecords)
        If CInt(oAffectedRows.ToString) > 0 Then
            'FIND ANOMALY
            p_blnFindAno = True
        End If
        p_oCmd.Parameters.Delete("FILE_ID")

        ' Code 202 needs one black-list entry that matches both the name and the account. Each row
        ' it flags also meets the conditions of 200 and 201, so such a row ends up with
        ' '200;201;202'.
        p_oCmd.CommandText = "UPDATE DTSAFBANKFILECP SET AFANOID = 1, AFANODESC = CASE WHEN AFANODESC IS NULL THEN N'202' ELSE CONCAT(AFANODESC,N';202') END" +
                         " WHERE (EXISTS(SELECT DTSPAYBENEF.BENEF_NAME FROM DTSPAYBENEF WHERE" +
                         " (DTSPAYBENEF.BENEF_RIB LIKE  DTSAFBANKFILECP.CREDITOR_ACCOUNT + '%' OR DTSAFBANKFILECP.CREDITOR_ACCOUNT LIKE '%' + DTSPAYBENEF.BENEF_RIB + '%' ) AND DTSAFBANKFILECP.CREDITOR_NAME = DTSPAYBENEF.BENEF_LABEL" +
                         " AND DTSPAYBENEF.BENEF_TYPELIST = 2 AND DTSPAYBENEF.VPNAME = '" + Replace(Entity_Name, "'", "''") + "')" +
                         " OR EXISTS(SELECT DTSPAYBENEF.BENEF_NAME FROM DTSPAYBENEF,DTSPAYBENEFCPTE WHERE" +
                         " DTSAFBANKFILECP.CREDITOR_ACCOUNT LIKE '%' + DTSPAYBENEFCPTE.BENEF_RIB AND DTSAFBANKFILECP.CREDITOR_NAME = DTSPAYBENEF.BENEF_LABEL AND DTSPAYBENEF.BENEF_TYPELIST = 2 AND DTSPAYBENEF.BENEF_NAME = DTSPAYBENEFCPTE.BENEF_NAME AND DTSPAYBENEF.VPNAME = DTSPAYBENEFCPTE.VPNAME " +
                         " AND DTSPAYBENEF.VPNAME = '" + Replace(Entity_Name, "'", "''") + "' ))" +
                         " AND DTSAFBANKFILECP.FILE_ID = ?"
        p_oCmd.Parameters.Append(p_oCmd.CreateParameter("FILE_ID", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, 37, p_strFileId))
        p_oCmd.Execute(oAffectedRows, Type.Missing, ADODB.ExecuteOptionEnum.adExecuteNoRecords)
        If CInt(oAffectedRows.ToString) > 0 Then
            'FIND ANOMALY
            p_blnFindAno = True
        End If
        p_oCmd.Parameters.Delete("FILE_ID")

    End Sub

    ''' <summary>
    ''' Joins the state reasons of the payment, bank_account, company and correlation groups into
    ''' one text. Reasons inside a group are separated by spaces, and each group after payment is
    ''' prefixed with ". ".
    ''' </summary>
    Private Function m_GetMotif(ByRef p_oTrnRep As TRUSTPAIR.PAYMENT_CHECKS_CREA_REP) As String

        Dim strMotif As String = ""

        Try
            If p_oTrnRep IsNot Nothing Then
                ' For example, payment reasons ["A","B"] and bank_account reasons ["C"], with the
                ' other groups Nothing, give "A B. C". If payment is Nothing and bank_account
                ' holds ["C"], the result starts with ". C".
                strMotif = If(p_oTrnRep.attributes.state_reasons.payment.state_reasons Is Nothing, "", String.Join(" ", p_oTrnRep.attributes.state_reasons.payment.state_reasons))
                strMotif = strMotif & If(p_oTrnRep.attributes.state_reasons.bank_account.state_reasons Is Nothing, "", ". " & String.Join(" ", p_oTrnRep.attributes.state_reasons.bank_account.state_reasons))
                strMotif = strMotif & If(p_oTrnRep.attributes.state_reasons.company.state_reasons Is Nothing, "", ". " & String.Join(" ", p_oTrnRep.attributes.state_reasons.company.state_reasons))
                strMotif = strMotif & If(p_oTrnRep.attributes.state_reasons.correlation.state_reasons Is Nothing, "", ". " & String.Join(" ", p_oTrnRep.attributes.state_reasons.correlation.state_reasons))
            End If
        Catch ex As Exception
            ' Any error, such as a Nothing attributes or state_reasons object, is reported with
            ' code [101201]. WriteStackTrace makes the stack trace appear inside <!-- --> only for
            ' the first report. Later reports carry the message alone.
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[101201]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[101201]" & ex.Message)
            End If
        End Try

        ' When p_oTrnRep is Nothing this returns "".
        Return strMotif
    End Function

#End Region

End Class
