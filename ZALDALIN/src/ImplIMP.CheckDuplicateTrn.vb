Imports System.Object
Imports System.Xml.Xsl
Imports System.Security.Cryptography
Imports ADODB
Imports Sage.fcs.client
Imports BCSCRYPTO.Cryptoinfo


Public Class ImplIMP
    Inherits BASE


    ''' <summary>
    ''' Returns True when DTSPAYVIR already holds a transfer of the same VIR_TYPE that matches every
    ''' enabled criterion, and False otherwise. Each enabled flag appends one AND filter built from
    ''' p_hashVal, and a key missing from it throws on ToString.
    ''' </summary>
    Private Function m_CheckDuplicateTrn(ByVal p_VxCtrlDuplicateRef As Boolean, ByVal p_VxCtrlDuplicateAmount As Boolean, ByVal p_VxCtrlDuplicateCur As Boolean, ByVal p_VxCtrlDuplicatePaye As Boolean, ByVal p_VxCtrlDuplicateDateope As Boolean, ByVal p_VxCtrlDuplicateCptedeb As Boolean, ByVal p_strVirType As String, ByRef p_oCmd As Command, ByRef p_hashVal As Hashtable) As Boolean
        Dim rs As Recordset = Nothing
        Dim bRet As Boolean = True
        Dim cSQL As String = ""

        'Identique referance
        If p_VxCtrlDuplicateRef Then
            ' Single quotes are doubled so the reference stays one SQL string literal.
            cSQL += " AND DTSPAYVIR.REFERENCE = '" + p_hashVal("REFERENCE").ToString.Replace("'", "''") + "'"
        End If

        'Identique amount
        If p_VxCtrlDuplicateAmount Then
            ' AMOUNT goes through AmountToSql and is inserted without quotes.
            cSQL += " AND DTSPAYVIR.AMOUNT = " + AmountToSql(p_hashVal("AMOUNT").ToString)
        End If

        'Identique currency amount
        If p_VxCtrlDuplicateCur Then
            cSQL += " AND DTSPAYVIR.CURRENCY_AMOUNT = '" + p_hashVal("CURRENCY_AMOUNT").ToString.Replace("'", "''") + "'"
        End If

        'Identique beneficiary name
        If p_VxCtrlDuplicatePaye Then
            ' For type "1" the payee name is compared directly. Other types match any beneficiary
            ' name that shares the label of this IDTRSVIR's temporary beneficiary row.
            If p_strVirType = "1" Then
                cSQL += " AND DTSPAYVIR.PAYE = '" + p_hashVal("PAYE").ToString.Replace("'", "''") + "'"
            Else
                cSQL += " AND DTSPAYVIR.PAYE IN (SELECT BENEF_NAME FROM DTSPAYBENEF WHERE BENEF_LABEL = (SELECT BENEF_LABEL FROM DTSPAYBENEF_TMP WHERE IDTRSVIR = " + p_hashVal("IDTRSVIR").ToString + "))"
            End If
        End If

        'Identique execution date
        If p_VxCtrlDuplicateDateope Then
            ' OP_DATE is read as month, day and year at fixed offsets, so "03/15/2024" becomes {ts
            ' '2024-03-15 00:00:00'}. A string shorter than ten characters throws.
            cSQL += " AND DTSPAYVIR.OP_DATE = {ts '" + p_hashVal("OP_DATE").ToString.Substring(6, 4) + "-" + p_hashVal("OP_DATE").ToString.Substring(0, 2) + "-" + p_hashVal("OP_DATE").ToString.Substring(3, 2) + " 00:00:00'}"
        End If
        'Identique debit account
        If p_VxCtrlDuplicateCptedeb Then
            cSQL += " AND DTSPAYVIR.ACCT_FROM = '" + p_hashVal("ACCT_FROM").ToString.Replace("'", "''") + "'"
        End If

        'Exclure les lots rejetes et les traitements en erreur
        cSQL += " AND DTSPAYVIR.IDBATCH IN (SELECT IDBATCH" +
                        " FROM DTSPAYBATCH" +
                        " WHERE IDFILE IN (SELECT IDFILE" +
                        " FROM DTSPAYORIFILE" +
                        " WHERE IDJOB NOT IN (SELECT IDJOB" +
                        " FROM DTSPAYJOB" +
                        " WHERE JOBERROR IS NOT NULL" +
                        " UNION" +
                        " SELECT IDJOB" +
                        " FROM DTSPAYGENFILE" +
                        " WHERE FILEERROR IS NOT NULL)))"

        If p_VxCtrlDuplicateRef Or p_VxCtrlDuplicateAmount Or p_VxCtrlDuplicateCur Or p_VxCtrlDuplicatePaye Or p_VxCtrlDuplicateDateope Or p_VxCtrlDuplicateCptedeb Then
            ' Only transfers in batches whose job has no JOBERROR, and has no generated file with
            ' a FILEERROR, are counted.
            p_oCmd.CommandText = "SELECT COUNT(*) AS CNT FROM DTSPAYVIR WHERE VIR_TYPE = " + p_strVirType + cSQL

            rs = p_oCmd.Execute()
            ' An empty recordset leaves bRet True, so only an explicit count of zero clears the
            ' duplicate result.
            If Not rs.EOF Then
                If CLng(rs.Fields("CNT").Value) = 0 Then
                    bRet = False
                End If
            End If
            rs.Close()
            rs = Nothing
        Else
            ' With no criterion enabled the database is never queried and the transfer is never
            ' treated as a duplicate.
            bRet = False
        End If

        Return bRet
    End Function
End Class
