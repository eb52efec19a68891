' Supports the import of transfers held in staging tables. It deletes a batch's staging rows and
' reattaches a staging payee row to a stored transfer. It checks that all transfers of a remise
' map to one entry profile and share the values that profile requires. When a transfer fails, it
' writes the transfer's import XML to a reject file and rolls back the open transaction, then
' skips the transfer, its remise or the rest of the batch according to the import option. All
' queries run on one ADODB Command passed by reference, and each helper that binds parameters
' removes them before returning, so the next query on that command starts with the parameters it
' had before.
Imports ADODB
Imports System.IO
Imports System.Text
Imports System.Xml
Imports DTSCOMMONPAY

Partial Public Class ImplIMP
    Inherits BASE

#Region "Private function"

    ''' <summary>
    ''' Removes the staging rows of batch p_lngIdBatch that belong to the current Entity_Name, from
    ''' p_strTabOpData when one is given and from DTSPAYVIR_TMP otherwise. Any failure is swallowed,
    ''' so a batch id that matches nothing or a bad table name leaves the caller running.
    ''' </summary>
    Private Sub m_DeleteVirTmp(ByVal p_lngIdBatch As Long, ByRef p_oCmd As Command, Optional ByVal p_strTabOpData As String = "")
        Try
            If Not String.IsNullOrEmpty(p_strTabOpData) Then
                ' Entity_Name is embedded as a SQL literal, so each single quote is doubled to
                ' keep the literal closed at the right place.
                p_oCmd.CommandText = "DELETE FROM " & p_strTabOpData & " WHERE IDBATCH = " & p_lngIdBatch.ToString() & " AND VPNAME = '" & Replace(Entity_Name, "'", "''") & "'"
            Else
                p_oCmd.CommandText = "DELETE FROM DTSPAYVIR_TMP WHERE IDBATCH = " & p_lngIdBatch.ToString() & " AND VPNAME = '" & Replace(Entity_Name, "'", "''") & "'"
            End If
            p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
        Catch e As Exception
            ' Mauvais IDBATCH
        End Try
    End Sub

    ''' <summary>
    ''' Runs the query already set in p_oCmd.CommandText, binding p_strIdTrsVir to its single "?"
    ''' placeholder, and returns the open recordset to the caller.
    ''' </summary>
    Private Function m_ExecuteByIdTrsVir(ByRef p_oCmd As Command, ByVal p_strIdTrsVir As String) As Recordset
        ' A Nothing id is bound as an empty string, so callers need no null check.
        Dim l_strValue As String = If(p_strIdTrsVir, "")
        ' The declared size is the string length but never below 1. An empty id is still bound as
        ' a one-character-size varchar rather than a zero-size parameter.
        p_oCmd.Parameters.Append(p_oCmd.CreateParameter("IDTRSVIR", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, Math.Max(1, l_strValue.Length), l_strValue))
        Try
            Return p_oCmd.Execute(, , -1)
        Finally
            ' Removes the parameter appended above, even when Execute throws, so the shared
            ' command can be reused by the next query without carrying a stale bound value.
            p_oCmd.Parameters.Delete(p_oCmd.Parameters.Count - 1)
        End Try
    End Function

    ''' <summary>
    ''' Makes the staging payee row of a transfer (IDTRSVIR p_strIdTrsVirTmp) the payee row of the
    ''' stored transfer p_lngIdTrsVir, where the histories, CheckTrnRef and getBenefData read it:
    ''' IDTRSVIRPROD takes the stored id and IS_TIERS_OCC the stored transfer's flag of an
    ''' occasional payee (its column p_strTiersOccCol). The row leaves the staging ids (IDTRSVIR
    ''' NULL), so the delete of the staging rows that follows keeps it.
    ''' </summary>
    Private Sub m_KeepBenefTmp(ByRef p_oCmd As Command, ByVal p_strIdTrsVirTmp As String, ByVal p_lngIdTrsVir As Long, ByVal p_strTiersOccCol As String)
        ' The three "?" are bound in the order the parameters are appended below: the new
        ' IDTRSVIRPROD, the stored id for the subquery that reads the payee flag, then the staging
        ' id in the WHERE clause. p_strTiersOccCol is concatenated in as a column name, not bound.
        p_oCmd.CommandText = "UPDATE DTSPAYBENEF_TMP SET IDTRSVIR = NULL, IDTRSVIRPROD = ?, IS_TIERS_OCC = (SELECT " & p_strTiersOccCol & " FROM DTSPAYVIR WHERE IDTRSVIR = ?) WHERE IDTRSVIR = ?"
        ' Both stored-id parameters carry the same value; they are separate because each
        ' placeholder needs its own positional parameter.
        p_oCmd.Parameters.Append(p_oCmd.CreateParameter("IDTRSVIRPROD", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 19, CDec(p_lngIdTrsVir)))
        p_oCmd.Parameters.Append(p_oCmd.CreateParameter("IDTRSVIR", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 19, CDec(p_lngIdTrsVir)))
        p_oCmd.Parameters.Append(p_oCmd.CreateParameter("IDTRSVIRTMP", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 19, CDec(p_strIdTrsVirTmp)))
        Try
            p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
        Finally
            ' Deletes by name in reverse order of appending, leaving the shared command's
            ' parameters as they were before this call, even when Execute fails.
            p_oCmd.Parameters.Delete("IDTRSVIRTMP")
            p_oCmd.Parameters.Delete("IDTRSVIR")
            p_oCmd.Parameters.Delete("IDTRSVIRPROD")
        End Try
    End Sub

    ''' <summary>
    ''' Writes to the reject file the import XML of the transfer that failed, wrapped as a payment
    ''' element numbered p_i. For p_iImpOpt 1 it adds the XML of the other transfers in the same
    ''' batch and remise, and for 2 those of the whole batch. Those extra rows are inside an all
    ''' element, because they are rolled back with the failed transfer.
    ''' </summary>
    Private Sub m_FillXmlRjFileRM(ByVal p_iImpOpt As Short, ByVal p_strIdTrsVir As String, ByRef p_oCmd As Command, ByRef p_hwdXmlRejectFile As StreamWriter, ByVal p_lngIdBatch As Long, ByVal p_i As Integer, ByVal p_lngIdRemise As Long, ByVal p_strVirType As String)

        Dim l_sbSQL As New StringBuilder("", 512)
        Dim l_objRs As Recordset = Nothing
        Dim l_objXmlDoc As XmlDocument = Nothing
        Dim l_strColName As String = "IDTRSVIR"
        Dim l_strOpData As String = ""

        ' Nothing is written unless report generation is on; callers need not check Gen_Rpt
        ' themselves.
        If Not Gen_Rpt Then Return

        'Only HRL trs
        l_sbSQL.Append("SELECT XML FROM PAYIMPXML WHERE ")
        l_sbSQL.Append(l_strColName)
        l_sbSQL.Append(" = ?")
        p_oCmd.CommandText = l_sbSQL.ToString()
        ' Clears the builder once the first query is on the command, so the option-1 and option-2
        ' queries below start from an empty string.
        l_sbSQL.Remove(0, l_sbSQL.Length)

        l_objRs = m_ExecuteByIdTrsVir(p_oCmd, p_strIdTrsVir)

        If Not l_objRs.EOF Then
            l_objXmlDoc = New XmlDocument()

            ' With no resolver, LoadXml does not fetch any DTD or external entity that the stored
            ' XML might reference.
            l_objXmlDoc.XmlResolver = Nothing
            l_objXmlDoc.LoadXml(CStr(l_objRs.Fields("XML").Value))
            ' Only the inner XML of the first payment node is kept and rewrapped with the row
            ' number. For example, p_i = 3 gives a line that opens with payment i="3". If the
            ' stored XML has no payment node, the call throws; m_CheckRmErr swallows that.
            p_hwdXmlRejectFile.WriteLine("<payment i=" & Chr(34) & p_i.ToString & Chr(34) & ">" & l_objXmlDoc.SelectSingleNode("//payment").InnerXml.ToString() & "</payment>")
            l_objXmlDoc = Nothing

            If p_iImpOpt = 1 Then 'remise
                p_hwdXmlRejectFile.WriteLine("<all>")
                l_sbSQL.Append("SELECT XML FROM PAYIMPXML WHERE ")
                l_sbSQL.Append(l_strColName)
                l_sbSQL.Append(" in ")
                l_sbSQL.Append("(SELECT IDTRSVIR ")
                l_sbSQL.Append(l_strOpData)
                l_sbSQL.Append(" FROM VIR_TMP WHERE IDBATCH = ")
                l_sbSQL.Append(p_lngIdBatch.ToString())
                l_sbSQL.Append(" AND IDREMISE = ")
                l_sbSQL.Append(p_lngIdRemise.ToString())
                ' The "<> ?" excludes the failed transfer, which was already written above. That
                ' placeholder is bound by m_ExecuteByIdTrsVir to the same id.
                l_sbSQL.Append(") AND " & l_strColName & " <> ?")
                p_oCmd.CommandText = l_sbSQL.ToString()
                l_objRs.Close()
                l_objRs = m_ExecuteByIdTrsVir(p_oCmd, p_strIdTrsVir)

                While Not l_objRs.EOF
                    ' Sibling rows are written as stored, whole documents, unlike the failed
                    ' transfer whose payment node was unwrapped.
                    p_hwdXmlRejectFile.WriteLine(CStr(l_objRs.Fields("XML").Value))
                    l_objRs.MoveNext()
                End While

                l_objRs.Close()
                l_objRs = Nothing
                p_hwdXmlRejectFile.WriteLine("</all>")
            End If

            If p_iImpOpt = 2 Then ' batch 
                p_hwdXmlRejectFile.WriteLine("<all>")

                l_sbSQL.Append("SELECT XML FROM PAYIMPXML WHERE ")
                l_sbSQL.Append(l_strColName)
                l_sbSQL.Append(" in ")
                ' Unlike the remise query, this one has no IDREMISE filter, so every other
                ' transfer of the batch is listed.
                l_sbSQL.Append("(SELECT IDTRSVIR FROM " & l_strOpData & " VIR_TMP WHERE IDBATCH = ")
                l_sbSQL.Append(p_lngIdBatch.ToString())
                l_sbSQL.Append(") AND ")
                l_sbSQL.Append(l_strColName & " <> ?")
                p_oCmd.CommandText = l_sbSQL.ToString()
                l_objRs.Close()
                l_objRs = m_ExecuteByIdTrsVir(p_oCmd, p_strIdTrsVir)

                While Not l_objRs.EOF
                    p_hwdXmlRejectFile.WriteLine(CStr(l_objRs.Fields("XML").Value))
                    l_objRs.MoveNext()
                End While

                l_objRs.Close()
                l_objRs = Nothing
                p_hwdXmlRejectFile.WriteLine("</all>")
            End If
        End If

        ' Releases the recordset still held when the first query found no row or when p_iImpOpt
        ' was neither 1 nor 2. In the other paths it has already been closed and set to Nothing.
        FreeDbContext(l_objRs, Nothing, Nothing, 0)
        l_sbSQL = Nothing
    End Sub

    ''' <summary>
    ''' Works like m_FillXmlRjFileRM but reads DTSPAYIMPXML and DTSPAYVIR_TMP. Only p_iImpOpt 1 adds
    ''' the other transfers, and it takes every other transfer of the batch, since the query has no
    ''' remise filter. With option 2, only the failed transfer's payment element is written.
    ''' </summary>
    Private Sub m_FillXmlRjFileTRN(ByVal p_iImpOpt As Short, ByVal p_strIdTrsVir As String, ByRef p_oCmd As Command, ByRef p_hwdXmlRejectFile As StreamWriter, ByVal p_lngIdBatch As Long, ByVal p_i As Integer, ByVal p_strVirType As String)

        Dim l_sbSQL As New StringBuilder("", 512)
        Dim l_objXmlDoc As XmlDocument = Nothing
        Dim l_objRs As Recordset = Nothing
        Dim l_strColName As String = "IDTRSVIR"
        Dim l_strOpData As String = ""

        If Not Gen_Rpt Then Return
        'Only HRL trs
        l_sbSQL.Append("SELECT XML FROM DTSPAYIMPXML WHERE ")
        l_sbSQL.Append(l_strColName)
        l_sbSQL.Append(" = ?")
        p_oCmd.CommandText = l_sbSQL.ToString()
        ' Empties the builder so the option-1 query is built from scratch after the first one.
        l_sbSQL.Remove(0, l_sbSQL.Length)

        l_objRs = m_ExecuteByIdTrsVir(p_oCmd, p_strIdTrsVir)

        If Not l_objRs.EOF Then
            l_objXmlDoc = New XmlDocument()

            l_objXmlDoc.XmlResolver = Nothing
            l_objXmlDoc.LoadXml(CStr(l_objRs.Fields("XML").Value))
            ' Same rewrapping as the remise variant: the payment node's inner XML under a payment
            ' element numbered p_i. A missing node throws here.
            p_hwdXmlRejectFile.WriteLine("<payment i=" & Chr(34) & p_i.ToString & Chr(34) & ">" & l_objXmlDoc.SelectSingleNode("//payment").InnerXml.ToString() & "</payment>")
            l_objXmlDoc = Nothing

            If p_iImpOpt = 1 Then 'remise
                p_hwdXmlRejectFile.WriteLine("<all>")
                l_sbSQL.Append("SELECT XML FROM DTSPAYIMPXML WHERE ")
                l_sbSQL.Append(l_strColName)
                l_sbSQL.Append(" in ")
                l_sbSQL.Append("(SELECT IDTRSVIR FROM " & l_strOpData & " DTSPAYVIR_TMP WHERE IDBATCH = ")
                l_sbSQL.Append(p_lngIdBatch.ToString())
                l_sbSQL.Append(") AND ")
                l_sbSQL.Append(l_strColName & " <> ?")
                p_oCmd.CommandText = l_sbSQL.ToString()
                l_objRs.Close()
                l_objRs = m_ExecuteByIdTrsVir(p_oCmd, p_strIdTrsVir)

                While Not l_objRs.EOF
                    p_hwdXmlRejectFile.WriteLine(CStr(l_objRs.Fields("XML").Value))
                    l_objRs.MoveNext()
                End While

                l_objRs.Close()
                l_objRs = Nothing
                p_hwdXmlRejectFile.WriteLine("</all>")
            End If
        End If

        FreeDbContext(l_objRs, Nothing, Nothing, 0)
    End Sub

    ''' <summary>
    ''' Checks that every transfer of remise p_lngIdRemise falls in one group of entry profile and
    ''' issuing agency. On success it sets p_blnSuccess and returns the profile name in
    ''' l_strProfilName. Otherwise it writes an IDS_CRTLRM_PROFIL_ERR reject for row p_i and leaves
    ''' p_blnSuccess False.
    ''' </summary>
    Private Sub m_SameProfil(ByRef p_oCmd As Command, ByRef p_objRs As ADODB.Recordset, ByRef p_strVirType As String, ByRef p_blnSuccess As Boolean, ByVal p_lngNumTrs As Long, ByVal p_lngIdRemise As Long, ByRef l_strProfilName As String, ByVal p_i As Integer, ByRef p_hwdRptRejectFile As System.IO.StreamWriter)
        Dim l_sbSQL As New StringBuilder("", 1024)
        Dim l_objRs As ADODB.Recordset = Nothing

        Try
            p_blnSuccess = False
            '--------------- Control operations with différent Profil
            l_sbSQL.Append("SELECT count(*) AS NUM,PROFIL_PAY.PROFORMNAME FROM VIR_TMP,PROFIL_PAY ")
            l_sbSQL.Append(" WHERE VIR_TMP.VPNAME = '")
            l_sbSQL.Append(Replace(Entity_Name, "'", "''"))
            l_sbSQL.Append("' AND {fn rtrim(PROFIL_PAY.CODEAGENCE)}={fn rtrim(VIR_TMP.BANKEMET)} AND VIR_TMP.IDREMISE = ")
            l_sbSQL.Append(p_lngIdRemise.ToString())
            l_sbSQL.Append(" AND PROFIL_PAY.CATEGORIE=VIR_TMP.IDCAT AND VIR_TMP.IDCAT not in (select IDCAT from AUTOACCTRANS where VUNAME='")
            l_sbSQL.Append(Replace(User_Name, "'", "''"))
            ' Grouping by both profile name and BANKEMET splits the count whenever transfers map
            ' to different profiles or agencies.
            l_sbSQL.Append("') GROUP BY PROFIL_PAY.PROFORMNAME, VIR_TMP.BANKEMET")
            p_oCmd.CommandText = l_sbSQL.ToString()

            l_objRs = p_oCmd.Execute(, , -1)
            If Not l_objRs.EOF Then
                'La categorie a plusieur page de saisi
                If p_lngNumTrs <> CLng(l_objRs.Fields("NUM").Value) Then
                    m_GenXmlRptRejet(p_i, p_objRs, "IDS_CRTLRM_PROFIL_ERR", "", p_hwdRptRejectFile, p_strVirType)
                Else
                    l_strProfilName = l_objRs.Fields("PROFORMNAME").Value.ToString()
                    p_blnSuccess = True
                End If
            Else
                ' No matching row at all counts as success, and l_strProfilName keeps whatever
                ' value the caller passed in.
                p_blnSuccess = True
            End If

            FreeDbContext(l_objRs, Nothing, Nothing, 0)
            l_sbSQL = Nothing
        Catch ex As Exception
            l_sbSQL = Nothing
            FreeDbContext(l_objRs, Nothing, Nothing, 0)
            ' WriteStackTrace makes the stack trace travel, inside an XML comment, only with the
            ' first exception raised; later exceptions carry the code and message alone.
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[3019]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[3019]" & ex.Message)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Handles a transfer that failed inside remise p_lngIdRemise. It writes the reject XML, rolls
    ''' back the transaction on p_objConn and moves p_objRsRm past what the rollback undid. It
    ''' returns True when no rows remain to process.
    ''' </summary>
    Private Function m_CheckRmErr(ByVal p_iImpOpt As Short, ByRef p_hashVal As System.Collections.Hashtable, ByRef p_oCmd As Command, ByRef p_hwdXmlRejectFile As StreamWriter _
                , ByVal p_lngIdBatch As Long, ByVal p_i As Integer, ByRef p_lngIdRemise As Long, ByRef p_objConn As Connection, ByRef p_objRsRm As Recordset, ByRef p_blnIsRollback As Boolean, ByVal p_strVirType As String) As Boolean

        Dim l_blnDone As Boolean = False

        Try
            ' Failures while writing the reject XML are swallowed, so the rollback below still
            ' happens.
            m_FillXmlRjFileRM(p_iImpOpt, p_hashVal.Item("IDTRSVIR").ToString, p_oCmd, p_hwdXmlRejectFile, p_lngIdBatch, p_i, p_lngIdRemise, p_strVirType)
        Catch ex As Exception
            ' Mauvais IDBATCH
        End Try

        ' Option 0 undoes only the current transaction and steps past the single failed row. It
        ' returns False even if that step reaches EOF.
        If p_iImpOpt = 0 Then
            p_objConn.RollbackTrans()
            p_objRsRm.MoveNext()
        End If

        If p_iImpOpt = 1 Then
            p_objConn.RollbackTrans()

            ' Skips every following row with the same IDREMISE. This assumes the recordset keeps a
            ' remise's rows together. For example, IDREMISE values 7,7,7,8 with the cursor on the
            ' first 7 stop on the 8 and return False, while 7,7,7 alone hits EOF and returns True.
            While True
                If p_objRsRm.EOF Then
                    l_blnDone = True
                    Exit While
                End If

                If p_lngIdRemise <> CLng(p_objRsRm.Fields("IDREMISE").Value) Then
                    Exit While
                Else
                    p_objRsRm.MoveNext()
                End If

            End While
        End If

        ' Option 2 abandons the whole batch: it marks the rollback for the caller and reports that
        ' processing is done without moving the recordset.
        If (p_iImpOpt = 2) Then
            p_objConn.RollbackTrans()
            p_blnIsRollback = True
            l_blnDone = True
        End If

        ' For an option other than 0, 1 or 2, no rollback is done and False is returned.
        Return l_blnDone
    End Function 'm_CheckRmErr

    ''' <summary>
    ''' Checks that every type-1 transfer of the remise shares the values the profile
    ''' p_strProfilName marks as required. Any failed comparison writes an IDS_CRTLRM_XXSAME_ERR
    ''' reject for row p_i tagged "vts" and leaves p_blnSuccess False.
    ''' </summary>
    Private Sub m_SameInfoVts(ByRef p_oCmd As Command, ByRef p_objRs As ADODB.Recordset, ByRef p_blnSuccess As Boolean, ByVal p_lngIdRemise As Long, ByVal p_strProfilName As String, ByVal p_i As Integer, ByRef p_hwdRptRejectFile As System.IO.StreamWriter, ByVal p_lngNumTrs As Long)

        Dim l_objRs As ADODB.Recordset = Nothing
        Dim l_strVtsameagencyfordebitedaccount As String
        Dim l_strVtsameapplicant As String
        Dim l_strVtsamepayor As String
        Dim l_strVtsamedebitedaccount As String
        Dim l_strVtsameexecutiondate As String
        Dim l_strVtsamecurrency As String
        Dim l_strVtsamepriority As String
        Dim l_strVtsamefinality As String
        Dim l_strVtsamefeesimputation As String
        Dim l_sbColumns As StringBuilder
        Dim l_sbSQL As StringBuilder
        Try
            p_blnSuccess = False
            l_sbColumns = New StringBuilder("", 256)
            l_sbSQL = New StringBuilder("", 1024)
            'Récupérer le profil bon 
            l_strVtsameagencyfordebitedaccount = MyBase.GetValueProfilEx(Service_Name, Dsn_App, p_strProfilName, "Vtsameagencyfordebitedaccount", "NO")
            l_strVtsameapplicant = MyBase.GetValueProfilEx(Service_Name, Dsn_App, p_strProfilName, "Vtsameapplicant", "NO")
            l_strVtsamepayor = MyBase.GetValueProfilEx(Service_Name, Dsn_App, p_strProfilName, "Vtsamepayor", "NO")
            l_strVtsamedebitedaccount = MyBase.GetValueProfilEx(Service_Name, Dsn_App, p_strProfilName, "Vtsamedebitedaccount", "NO")
            l_strVtsameexecutiondate = MyBase.GetValueProfilEx(Service_Name, Dsn_App, p_strProfilName, "Vtsameexecutiondate", "NO")
            l_strVtsamecurrency = MyBase.GetValueProfilEx(Service_Name, Dsn_App, p_strProfilName, "Vtsamecurrency", "NO")
            l_strVtsamepriority = MyBase.GetValueProfilEx(Service_Name, Dsn_App, p_strProfilName, "Vtsamepriority", "NO")
            l_strVtsamefinality = MyBase.GetValueProfilEx(Service_Name, Dsn_App, p_strProfilName, "Vtsamefinality", "NO")
            l_strVtsamefeesimputation = MyBase.GetValueProfilEx(Service_Name, Dsn_App, p_strProfilName, "Vtsamefeesimputation", "NO")

            'Controle informations obligatoire
            If String.Compare(l_strVtsameagencyfordebitedaccount, "YES") = 0 Then
                l_sbColumns.Append("c1.CODEAGENCE")
            End If

            If String.Compare(l_strVtsameapplicant, "YES") = 0 Then
                If l_sbColumns.Length <> 0 Then l_sbColumns.Append(",")
                l_sbColumns.Append("VIR_TMP.DONORDRE")
            End If

            If String.Compare(l_strVtsamepayor, "YES") = 0 Then
                If l_sbColumns.Length <> 0 Then l_sbColumns.Append(",")
                l_sbColumns.Append("VIR_TMP.PAYEUR")
            End If

            If String.Compare(l_strVtsamedebitedaccount, "YES") = 0 Then
                If l_sbColumns.Length <> 0 Then l_sbColumns.Append(",")
                l_sbColumns.Append("VIR_TMP.ACCT_FROM")
            End If

            If String.Compare(l_strVtsameexecutiondate, "YES") = 0 Then
                If l_sbColumns.Length <> 0 Then l_sbColumns.Append(",")
                l_sbColumns.Append("VIR_TMP.OP_DATE")
            End If

            If String.Compare(l_strVtsamecurrency, "YES") = 0 Then
                If l_sbColumns.Length <> 0 Then l_sbColumns.Append(",")
                l_sbColumns.Append("VIR_TMP.CURRENCY_AMOUNT")
            End If

            If String.Compare(l_strVtsamefinality, "YES") = 0 Then
                If l_sbColumns.Length <> 0 Then l_sbColumns.Append(",")
                l_sbColumns.Append("VIR_TMP.FINALITY")
            End If

            If String.Compare(l_strVtsamepriority, "YES") = 0 Then
                If l_sbColumns.Length <> 0 Then l_sbColumns.Append(",")
                l_sbColumns.Append("VIR_TMP.EXECPRIORIT")
            End If

            If String.Compare(l_strVtsamefeesimputation, "YES") = 0 Then
                If l_sbColumns.Length <> 0 Then l_sbColumns.Append(",")
                l_sbColumns.Append("VIR_TMP.IMP_FRAIS")
            End If

            If l_sbColumns.Length <> 0 Then
                ' The inner join with CPTE on the debited account means a transfer whose ACCT_FROM
                ' has no CPTE row is not counted, which makes the total fall short of p_lngNumTrs.
                l_sbSQL.Append("select count(*) AS NUM from VIR_TMP,CPTE c1 where VIR_TMP.VPNAME='")
                l_sbSQL.Append(Replace(Entity_Name, "'", "''"))
                l_sbSQL.Append("' and VIR_TMP.VIR_TYPE = 1 and VIR_TMP.IDREMISE = ")
                l_sbSQL.Append(p_lngIdRemise.ToString)
                l_sbSQL.Append(" and c1.COMPTE = VIR_TMP.ACCT_FROM GROUP BY ")
                l_sbSQL.Append(l_sbColumns.ToString)

                p_oCmd.CommandText = l_sbSQL.ToString
                l_objRs = p_oCmd.Execute(, , -1)
                If Not l_objRs.EOF Then
                    'La categorie a plusieur page de saisi
                    If p_lngNumTrs <> CLng(l_objRs.Fields("NUM").Value) Then
                        m_GenXmlRptRejet(p_i, p_objRs, "IDS_CRTLRM_XXSAME_ERR", "", p_hwdRptRejectFile, "vts")
                    Else
                        p_blnSuccess = True
                    End If
                Else
                    p_blnSuccess = True
                End If

                FreeDbContext(l_objRs, Nothing, Nothing, 0)
                l_sbSQL = Nothing
            Else
                ' With no rule set to YES, no query runs and the check passes.
                p_blnSuccess = True
            End If

            l_sbColumns = Nothing
            l_sbSQL = Nothing
        Catch ex As Exception
            l_sbColumns = Nothing
            l_sbSQL = Nothing
            FreeDbContext(l_objRs, Nothing, Nothing, 0)
            If Not WriteStackTrace Then
                WriteStackTrace = True
                ' Same stack-trace-once reporting as the profile check, under code 3020.
                RaiseComException("[3020]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[3020]" & ex.Message)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Same check as m_SameInfoVts for type-2 transfers, using the Vd-prefixed profile settings
    ''' plus an RTGS rule on EXECRTGS. Rejects are tagged "vdom", and errors are raised under code
    ''' 3022.
    ''' </summary>
    Private Sub m_SameInfoVdom(ByRef p_oCmd As Command, ByRef p_objRs As ADODB.Recordset, ByRef p_blnSuccess As Boolean, ByVal p_lngIdRemise As Long, ByVal p_strProfilName As String, ByVal p_i As Integer, ByRef p_hwdRptRejectFile As System.IO.StreamWriter, ByVal p_lngNumTrs As Long)
        Dim l_sbColumns As New StringBuilder("", 256)
        Dim l_sbSQL As New StringBuilder("", 1024)
        Dim l_objRs As ADODB.Recordset = Nothing
        Dim l_strVdsameagencyfordebitedaccount As String
        Dim l_strVdsameapplicant As String
        Dim l_strVdsamepayor As String
        Dim l_strVdsamedebitedaccount As String
        Dim l_strVdsameexecutiondate As String
        Dim l_strVdsamecurrency As String
        Dim l_strVdsamepriority As String
        Dim l_strVdsamefinality As String
        Dim l_strVdsamertgs As String
        Dim l_strVdsamefeesimputation As String

        Try
            p_blnSuccess = False

            'Récupérer le profil bon 
            l_strVdsameagencyfordebitedaccount = MyBase.GetValueProfilEx(Service_Name, Dsn_App, p_strProfilName, "Vdsameagencyfordebitedaccount", "NO")
            l_strVdsameapplicant = MyBase.GetValueProfilEx(Service_Name, Dsn_App, p_strProfilName, "Vdsameapplicant", "NO")
            l_strVdsamepayor = MyBase.GetValueProfilEx(Service_Name, Dsn_App, p_strProfilName, "Vdsamepayor", "NO")
            l_strVdsamedebitedaccount = MyBase.GetValueProfilEx(Service_Name, Dsn_App, p_strProfilName, "Vdsamedebitedaccount", "NO")
            l_strVdsameexecutiondate = MyBase.GetValueProfilEx(Service_Name, Dsn_App, p_strProfilName, "Vdsameexecutiondate", "NO")
            l_strVdsamecurrency = MyBase.GetValueProfilEx(Service_Name, Dsn_App, p_strProfilName, "Vdsamecurrency", "NO")
            l_strVdsamepriority = MyBase.GetValueProfilEx(Service_Name, Dsn_App, p_strProfilName, "Vdsamepriority", "NO")
            l_strVdsamefinality = MyBase.GetValueProfilEx(Service_Name, Dsn_App, p_strProfilName, "Vdsamefinality", "NO")
            l_strVdsamertgs = MyBase.GetValueProfilEx(Service_Name, Dsn_App, p_strProfilName, "Vdsamertgs", "NO")
            l_strVdsamefeesimputation = MyBase.GetValueProfilEx(Service_Name, Dsn_App, p_strProfilName, "Vdsamefeesimputation", "NO")


            'Controle informations obligatoire
            If String.Compare(l_strVdsameagencyfordebitedaccount, "YES") = 0 Then
                l_sbColumns.Append("c1.CODEAGENCE")
            End If

            If String.Compare(l_strVdsameapplicant, "YES") = 0 Then
                If l_sbColumns.Length <> 0 Then l_sbColumns.Append(",")
                l_sbColumns.Append("VIR_TMP.DONORDRE")
            End If

            If String.Compare(l_strVdsamepayor, "YES") = 0 Then
                If l_sbColumns.Length <> 0 Then l_sbColumns.Append(",")
                l_sbColumns.Append("VIR_TMP.PAYEUR")
            End If

            If String.Compare(l_strVdsamedebitedaccount, "YES") = 0 Then
                If l_sbColumns.Length <> 0 Then l_sbColumns.Append(",")
                l_sbColumns.Append("VIR_TMP.ACCT_FROM")
            End If

            If String.Compare(l_strVdsameexecutiondate, "YES") = 0 Then
                If l_sbColumns.Length <> 0 Then l_sbColumns.Append(",")
                l_sbColumns.Append("VIR_TMP.OP_DATE")
            End If

            If String.Compare(l_strVdsamecurrency, "YES") = 0 Then
                If l_sbColumns.Length <> 0 Then l_sbColumns.Append(",")
                l_sbColumns.Append("VIR_TMP.CURRENCY_AMOUNT")
            End If

            If String.Compare(l_strVdsamefinality, "YES") = 0 Then
                If l_sbColumns.Length <> 0 Then l_sbColumns.Append(",")
                l_sbColumns.Append("VIR_TMP.FINALITY")
            End If

            If String.Compare(l_strVdsamepriority, "YES") = 0 Then
                If l_sbColumns.Length <> 0 Then l_sbColumns.Append(",")
                l_sbColumns.Append("VIR_TMP.EXECPRIORIT")
            End If

            ' The RTGS rule exists only for this transfer type; the type-1 check has no
            ' equivalent.
            If String.Compare(l_strVdsamertgs, "YES") = 0 Then
                If l_sbColumns.Length <> 0 Then l_sbColumns.Append(",")
                l_sbColumns.Append("VIR_TMP.EXECRTGS")
            End If

            If String.Compare(l_strVdsamefeesimputation, "YES") = 0 Then
                If l_sbColumns.Length <> 0 Then l_sbColumns.Append(",")
                l_sbColumns.Append("VIR_TMP.IMP_FRAIS")
            End If

            If l_sbColumns.Length <> 0 Then
                l_sbSQL.Append("select count(*) AS NUM from VIR_TMP,CPTE c1 where VIR_TMP.VPNAME='")
                l_sbSQL.Append(Replace(Entity_Name, "'", "''"))
                ' Only transfers with VIR_TYPE 2 in the remise are grouped. p_lngNumTrs is
                ' compared against that subset's first group.
                l_sbSQL.Append("' and VIR_TMP.VIR_TYPE = 2 and VIR_TMP.IDREMISE = ")
                l_sbSQL.Append(p_lngIdRemise.ToString)
                l_sbSQL.Append(" and c1.COMPTE = VIR_TMP.ACCT_FROM GROUP BY ")
                l_sbSQL.Append(l_sbColumns.ToString)

                p_oCmd.CommandText = l_sbSQL.ToString
                l_objRs = p_oCmd.Execute(, , -1)
                If Not l_objRs.EOF Then
                    'La categorie a plusieur page de saisi
                    If p_lngNumTrs <> CLng(l_objRs.Fields("NUM").Value) Then
                        m_GenXmlRptRejet(p_i, p_objRs, "IDS_CRTLRM_XXSAME_ERR", "", p_hwdRptRejectFile, "vdom")
                    Else
                        p_blnSuccess = True
                    End If
                Else
                    p_blnSuccess = True
                End If

                FreeDbContext(l_objRs, Nothing, Nothing, 0)
                l_sbSQL = Nothing
            Else
                ' With no rule enabled, no query runs and the check passes.
                p_blnSuccess = True
            End If

            l_sbColumns = Nothing
            l_sbSQL = Nothing
        Catch ex As Exception
            l_sbColumns = Nothing
            l_sbSQL = Nothing
            FreeDbContext(l_objRs, Nothing, Nothing, 0)
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[3022]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[3022]" & ex.Message)
            End If
        End Try
    End Sub

#End Region


End Class 'ImplIMP
