Imports System.Text
Imports ADODB

Partial Public Class ImplRTRANSACTIONS

    ''' <summary>
    ''' Retraite (corrige) les transactions en incident choisies : meme selection que ImplAnnulInc
    ''' (page "retraitincfile" : fichiers, "retraitincrm" : remises, sinon transactions), chaque
    ''' transaction de l'entite passe au statut 20 (retraitee) avec la cause 7, comme le fait le
    ''' retraitement automatique pour la transaction d'origine.
    ''' </summary>
    Public Sub ImplRetraitInc(ByRef p_oValues As REQUESTDATA)
        Dim l_oSQL As New StringBuilder("", 1024)
        Dim sNB_REF As String = ""
        Dim sNB_REF_RMV As String = ""
        Dim sNB_REF_ALL As String = ""
        Dim sNB_REF_RQ As String = ""
        Dim sQryUpd As New StringBuilder("", 2048)
        Dim asIDTRSVIR() As String = Nothing
        Dim oSDCN As New ADODB.Connection
        Dim oSDCM As New ADODB.Command
        Dim i, ipos As Integer
        Dim iTransCount As Integer = 0
        Dim sPage As String = ""
        Dim l_strWhere As String

        Try
            InitCommand(oSDCM, True)

            oSDCN.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            oSDCN.Open(Dsn_Fi)
            InitConnection(oSDCN)

            oSDCM.ActiveConnection = oSDCN

            If Not p_oValues.Item("page") Is Nothing Then sPage = p_oValues.Item("page").ToString()
            If Not p_oValues.Item("NB_REF") Is Nothing Then sNB_REF = p_oValues.Item("NB_REF").ToString()
            If Not p_oValues.Item("NB_REF_RMV") Is Nothing Then sNB_REF_RMV = p_oValues.Item("NB_REF_RMV").ToString()
            If Not p_oValues.Item("NB_REF_ALL") Is Nothing Then sNB_REF_ALL = p_oValues.Item("NB_REF_ALL").ToString()
            If Not p_oValues.Item("NB_REF_RQ") Is Nothing Then sNB_REF_RQ = Base64ToTxt(p_oValues.Item("NB_REF_RQ").ToString())

            goAsyncMode(sNB_REF_ALL, sNB_REF_RQ, sNB_REF_RMV, sNB_REF, sQryUpd, asIDTRSVIR, oSDCM, "VIR", "VIR.IDTRSVIR", "", False)

            iTransCount = oSDCN.BeginTrans()

            If String.Compare(sNB_REF_ALL, "ALL") = 0 Then
                If Not String.IsNullOrEmpty(sNB_REF_RQ) Then
                    l_strWhere = " WHERE VIR.IDTRSVIR in (" & sNB_REF_RQ & ") AND VIR.VPNAME = ?"
                    If sQryUpd.Length > 0 Then
                        l_strWhere &= " AND VIR.IDTRSVIR not in (" & m_RetraitSelection(sPage, sQryUpd.ToString()) & ")"
                    End If
                    m_RetraitUpdate(oSDCM, l_strWhere)
                End If
            Else
                For i = 1 To asIDTRSVIR.GetLength(0) - 1
                    ipos = asIDTRSVIR(i).IndexOf("="c)
                    If sQryUpd.Length > 0 Then sQryUpd.Append(",")
                    sQryUpd.Append(CLng(asIDTRSVIR(i).Substring(ipos + 1)).ToString())
                    If (sQryUpd.Length > 2500 Or i = asIDTRSVIR.GetLength(0) - 1) Then
                        m_RetraitUpdate(oSDCM, " WHERE VIR.IDTRSVIR in (" & m_RetraitSelection(sPage, sQryUpd.ToString()) & ") AND VIR.VPNAME = ?")
                        sQryUpd.Remove(0, sQryUpd.Length)
                    End If
                Next
            End If
            oSDCN.CommitTrans()
            oSDCM = Nothing
            oSDCN.Close()
            oSDCN = Nothing

        Catch ex As Exception
            Dim RSCLOSE As ADODB.Recordset = Nothing
            FreeDbContext(RSCLOSE, oSDCM, oSDCN, iTransCount)

            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[30521]" + ex.Message + "<!--" + ex.StackTrace + "-->")
            Else
                RaiseComException("[30521]" + ex.Message)
            End If
        Finally
            l_oSQL = Nothing
            sQryUpd = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Transactions designated by the ids of the page: files (PAYCORRID), remittances, or the
    ''' transactions themselves.
    ''' </summary>
    Private Function m_RetraitSelection(ByVal p_strPage As String, ByVal p_strIds As String) As String
        If String.Compare(p_strPage, "retraitincfile") = 0 Then
            Return "SELECT PAYCORRID.IDTRSVIR FROM PAYCORRID WHERE PAYCORRID.IDFIC in (" & p_strIds & ")"
        ElseIf String.Compare(p_strPage, "retraitincrm") = 0 Then
            Return "SELECT VIR.IDTRSVIR FROM VIR,REMISE WHERE VIR.IDREMISE = REMISE.IDREMISE AND REMISE.IDREMISE IN (" & p_strIds & ")"
        End If
        Return p_strIds
    End Function

    ''' <summary>
    ''' Status 20, cause 7, for the transactions of p_strWhere (its one marker is the entity).
    ''' </summary>
    Private Sub m_RetraitUpdate(ByRef p_oCmd As ADODB.Command, ByVal p_strWhere As String)
        p_oCmd.CommandText = "INSERT INTO STATUS_VIR (IDTRSVIR,STATUS,STATUS_DATE,STATUS_VUNAME,STATUS_FULLVUNAME,IDCAUSE) SELECT IDTRSVIR,20,{fn now()},?,?,7 FROM VIR" & p_strWhere
        p_oCmd.Parameters.Append(p_oCmd.CreateParameter("STATUS_VUNAME", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 128, If(User_Name, "")))
        p_oCmd.Parameters.Append(p_oCmd.CreateParameter("STATUS_FULLVUNAME", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 256, If(FullUser_Name, "")))
        p_oCmd.Parameters.Append(p_oCmd.CreateParameter("VPNAME", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 128, If(Entity_Name, "")))
        p_oCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)

        p_oCmd.CommandText = "UPDATE VIR SET STATUS = 20, STATUS_VUNAME = ?, STATUS_FULLVUNAME = ?" & p_strWhere
        p_oCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)

        p_oCmd.Parameters.Delete("STATUS_VUNAME")
        p_oCmd.Parameters.Delete("STATUS_FULLVUNAME")
        p_oCmd.Parameters.Delete("VPNAME")
    End Sub

End Class
