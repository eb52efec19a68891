Imports System.Text
Imports System.Runtime.InteropServices
Imports ADODB
Imports System.Globalization
Imports System.Xml.XPath

Public Class ImplHISTORY
    Inherits ZALDALIN.BASE

    Private Sub m_UpdateStatus(ByVal l_Field As String, ByVal l_TypeMessage As String, ByVal l_MessageID As String, ByVal l_Date As String, ByVal l_ID As String, ByVal l_Status As String, ByVal l_Code As String)
        Dim l_Sql As StringBuilder
        Dim cn As New ADODB.Connection
        Dim cmd As New ADODB.Command
        Dim rs As Recordset = Nothing
        l_Sql = New System.Text.StringBuilder("", 512)
        Dim l_nTransLevel As Integer = 0

        Try

            If Not IsValidNumber(l_Status) Then Exit Sub

            InitCommand(cmd, True)
            cn.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            cn.Open(Dsn_Fi)
            InitConnection(cn)
            cmd.ActiveConnection = cn
            l_nTransLevel = cn.BeginTrans()
            If Dsn_FiType = eDataBaseType.MSSQL Then
                l_Sql.Append("SELECT TOP 1 * FROM TAB_SEMAPHORE WITH (TABLOCKX)")
            ElseIf Dsn_FiType = eDataBaseType.MYSQL Then
                l_Sql.Append("LOCK TABLES TAB_SEMAPHORE WRITE,REMISE WRITE,PAYCORRID READ,STATUS_REMISE WRITE,VIR WRITE,STATUS_VIR WRITE")
            ElseIf Dsn_FiType = eDataBaseType.ORACLE Then
                l_Sql.Append("LOCK TABLE TAB_SEMAPHORE IN EXCLUSIVE MODE")
            End If
            cmd.CommandText = l_Sql.ToString
            l_Sql.Remove(0, l_Sql.Length)
            cmd.Execute()

            l_TypeMessage = l_TypeMessage.Replace("'", "''")
            l_MessageID = l_MessageID.Replace("'", "''")
            l_Date = l_Date.Replace("'", "''")
            l_Code = l_Code.Replace("'", "''")
            l_ID = If(l_ID, "").Replace("'", "''")

            If l_Field <> "IDTRSVIR" Then
                l_Sql.Append("update REMISE set STATUS=")
                l_Sql.Append(CInt(l_Status))
                l_Sql.Append(" where IDREMISE in ")
                l_Sql.Append("(select distinct IDREMISE from PAYCORRID where ")

                If l_Field = "IDINTERCHANGE" Or l_Field = "IDMESSAGE" Or l_Field = "IDFICEXT" Then
                    l_Sql.Append(l_Field)
                    l_Sql.Append("='")
                    l_Sql.Append(l_ID)
                    l_Sql.Append("')")
                Else
                    l_Sql.Append(l_Field)
                    l_Sql.Append("=")
                    l_Sql.Append(l_ID)
                    l_Sql.Append(")")
                End If


                cmd.CommandText = l_Sql.ToString
                l_Sql.Remove(0, l_Sql.Length)
                cmd.Execute()

                l_Sql.Append("insert into STATUS_REMISE ")
                l_Sql.Append("(IDREMISE,STATUS,STATUS_DATE,STATUS_VUNAME,STATUS_FULLVUNAME,CAUSE) ")
                l_Sql.Append("select distinct IDREMISE")
                l_Sql.Append(",")
                l_Sql.Append(CInt(l_Status))
                l_Sql.Append(",")
                l_Sql.Append("{fn now()}")
                l_Sql.Append(",")
                l_Sql.Append("'$SYSTEM$'")
                l_Sql.Append(",")
                l_Sql.Append("N'")
                l_Sql.Append("$SYSTEM$")
                l_Sql.Append(" - ")
                l_Sql.Append(l_TypeMessage)
                l_Sql.Append(" N° ")
                l_Sql.Append(l_MessageID)
                l_Sql.Append("/")
                l_Sql.Append(l_Date)
                l_Sql.Append("'")
                l_Sql.Append(",")
                l_Sql.Append("N'")
                l_Sql.Append(l_TypeMessage)
                l_Sql.Append(" ")
                l_Sql.Append(l_Code)
                l_Sql.Append("'")
                l_Sql.Append(" from PAYCORRID where ")

                If l_Field = "IDINTERCHANGE" Or l_Field = "IDMESSAGE" Or l_Field = "IDFICEXT" Then
                    l_Sql.Append(l_Field)
                    l_Sql.Append("='")
                    l_Sql.Append(l_ID)
                    l_Sql.Append("'")
                Else
                    l_Sql.Append(l_Field)
                    l_Sql.Append("=")
                    l_Sql.Append(l_ID)
                End If
                cmd.CommandText = l_Sql.ToString
                l_Sql.Remove(0, l_Sql.Length)
                cmd.Execute()

            End If

            l_Sql.Append("update VIR set STATUS=")
            l_Sql.Append(CInt(l_Status))
            l_Sql.Append(" where IDTRSVIR in ")
            l_Sql.Append("(select distinct IDTRSVIR from PAYCORRID where ")

            If l_Field = "IDINTERCHANGE" Or l_Field = "IDMESSAGE" Or l_Field = "IDFICEXT" Then
                l_Sql.Append(l_Field)
                l_Sql.Append("='")
                l_Sql.Append(l_ID)
                l_Sql.Append("')")
            Else
                l_Sql.Append(l_Field)
                l_Sql.Append("=")
                l_Sql.Append(l_ID)
                l_Sql.Append(")")
            End If
            cmd.CommandText = l_Sql.ToString
            l_Sql.Remove(0, l_Sql.Length)
            cmd.Execute()

            l_Sql.Append("insert into STATUS_VIR ")
            l_Sql.Append("(IDTRSVIR,STATUS,STATUS_DATE,STATUS_VUNAME,STATUS_FULLVUNAME,CAUSE) ")
            l_Sql.Append("select distinct IDTRSVIR")
            l_Sql.Append(",")
            l_Sql.Append(CInt(l_Status))
            l_Sql.Append(",")
            l_Sql.Append("{fn now()}")
            l_Sql.Append(",")
            l_Sql.Append("'$SYSTEM$'")
            l_Sql.Append(",")
            l_Sql.Append("N'")
            l_Sql.Append("$SYSTEM$")
            l_Sql.Append(" - ")
            l_Sql.Append(l_TypeMessage)
            l_Sql.Append(" N° ")
            l_Sql.Append(l_MessageID)
            l_Sql.Append("/")
            l_Sql.Append(l_Date)
            l_Sql.Append("'")
            l_Sql.Append(",")
            l_Sql.Append("N'")
            l_Sql.Append(l_TypeMessage)
            l_Sql.Append(" ")
            l_Sql.Append(l_Code)
            l_Sql.Append("'")
            l_Sql.Append(" from PAYCORRID where ")

            If l_Field = "IDINTERCHANGE" Or l_Field = "IDMESSAGE" Or l_Field = "IDFICEXT" Then
                l_Sql.Append(l_Field)
                l_Sql.Append("='")
                l_Sql.Append(l_ID)
                l_Sql.Append("'")
            Else
                l_Sql.Append(l_Field)
                l_Sql.Append("=")
                l_Sql.Append(l_ID)
            End If
            cmd.CommandText = l_Sql.ToString
            l_Sql.Remove(0, l_Sql.Length)
            cmd.Execute()
            cn.CommitTrans()
            If Dsn_FiType = eDataBaseType.MYSQL Then
                cmd.CommandText = "UNLOCK TABLES"
                cmd.Execute()
            End If
            cmd = Nothing
            cn.Close()
            cn = Nothing
            l_Sql = Nothing
        Catch e As Exception
            l_Sql = Nothing
            If Dsn_FiType = eDataBaseType.MYSQL Then
                Try
                    cmd.CommandText = "UNLOCK TABLES"
                    cmd.Execute()
                Catch ex As Exception
                End Try
            End If

            FreeDbContext(rs, cmd, cn, l_nTransLevel)
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[17007]" & e.Message & "<!--" & e.StackTrace & "-->")
            Else
                RaiseComException("[17007]" & e.Message)
            End If
        End Try
    End Sub

    '--- Mise à jour du status de l'HST par idTrs scoré
    Public Function ImplHstUpdateStatus(ByVal p_strType As String, ByVal p_strStatus As String, ByVal p_strIdTrs As String) As Integer
        Dim l_Sql As StringBuilder
        Dim cn As New Connection
        Dim cmd As New Command
        Dim l_nTransLevel As Integer = 0
        Dim l_value As Object = Nothing
        Dim l_NbRowsUpdated As Integer = 0
        Dim l_nStatus As Long
        Dim l_nIdTrs As Long
        ImplHstUpdateStatus = 0



        l_Sql = New System.Text.StringBuilder("", 512)

        Try
            InitCommand(cmd, True)
            cn.CursorLocation = CursorLocationEnum.adUseClient
            cn.Open(Dsn_Fi)
            InitConnection(cn)
            cmd.ActiveConnection = cn

            l_nTransLevel = cn.BeginTrans()

            If String.Compare(p_strType, "7") = 0 Then
                If Not Long.TryParse(p_strStatus, NumberStyles.Integer, CultureInfo.InvariantCulture, l_nStatus) Then
                    Throw New ArgumentException("Invalid status", "p_strStatus")
                End If
                If Not Long.TryParse(p_strIdTrs, NumberStyles.Integer, CultureInfo.InvariantCulture, l_nIdTrs) Then
                    Throw New ArgumentException("Invalid transfer id", "p_strIdTrs")
                End If
                l_Sql.Append("UPDATE ORDERPAYDATA SET IDBATCHOPCP=null,IDBATCHVIRCP=null,STATUS=")
                l_Sql.Append(l_nStatus.ToString(CultureInfo.InvariantCulture))
                l_Sql.Append(" WHERE VPNAME in (select VPNAME from ENTITE where NAME_CP = '")
                l_Sql.Append(Entity_Name)
                l_Sql.Append("') AND IDTRSVIR=")
                l_Sql.Append(l_nIdTrs.ToString(CultureInfo.InvariantCulture))
                cmd.CommandText = l_Sql.ToString
                l_Sql.Remove(0, l_Sql.Length)

                cmd.Execute(l_value)

                l_NbRowsUpdated = CInt(l_value)

                If l_NbRowsUpdated <> 0 Then
                    UpdateTableStatus(cmd, p_strIdTrs, p_strStatus, User_Name, FullUser_Name, "", "", "", "", "", "ORDERPAYSTATUS", "")
                End If

            End If

            cn.CommitTrans()
            cmd = Nothing
            cn.Close()
            cn = Nothing
            l_Sql = Nothing

            ImplHstUpdateStatus = l_NbRowsUpdated

        Catch e As Exception
            l_Sql = Nothing
            Dim rs As Recordset = Nothing
            FreeDbContext(rs, cmd, cn, l_nTransLevel)
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[17006]" & e.Message & "<!--" & e.StackTrace & "-->")
            Else
                RaiseComException("[17006]" & e.Message)
            End If
        End Try
    End Function

    ''' <summary>
    ''' Mise à jour des status EBICS PAIN.002 - RC005 Reason
    ''' </summary>
    Public Function ImplProcessStatusEbics(ByVal p_strFileName As String) As Boolean
        Dim nextMessage As XPathNodeIterator = Nothing
        Dim nextMessageSts As XPathNodeIterator = Nothing

        ImplProcessStatusEbics = False

        Try
            Dim strTpRecord As String
            Dim strMessageId As String
            Dim strCreateDate As String
            Dim strOrgnlMsgId As String
            Dim strGrpSts As String
            Dim strStsRsn As String

            Dim oxmlDocApp As New XPath.XPathDocument(p_strFileName)
            nextMessage = oxmlDocApp.CreateNavigator.Select("/pain.xrt.001_list/pain.xrt.001")

            While nextMessage.MoveNext

                strTpRecord = nextMessage.Current.SelectSingleNode("GrpHdr/Msgreturn/Tp").Value.Trim
                strMessageId = nextMessage.Current.SelectSingleNode("GrpHdr/Msgreturn/Id").Value.Trim
                strCreateDate = nextMessage.Current.SelectSingleNode("GrpHdr/Msgreturn/CreDtTm").Value.Trim

                Try

                    nextMessageSts = nextMessage.Current.Select("OrgnlGrpInfAndSts")

                    While nextMessageSts.MoveNext

                        strOrgnlMsgId = nextMessageSts.Current.SelectSingleNode("OrgnlMsgId").Value.Trim

                        If strOrgnlMsgId <> "" Then
                            strGrpSts = nextMessageSts.Current.SelectSingleNode("GrpSts").Value.Trim
                            Dim l_NodeRsn As XPathNavigator = nextMessageSts.Current.SelectSingleNode("StsRsnInf/StsRsn/Cd")
                            strStsRsn = If(l_NodeRsn Is Nothing, "", l_NodeRsn.Value.Trim)
                            If strStsRsn = "NARR" Then
                                strStsRsn = nextMessageSts.Current.SelectSingleNode("StsRsnInf/StsRsn/Rsn").Value.Trim
                            End If

                            If strGrpSts <> "3008" Then
                                m_UpdateStatusEbics(strOrgnlMsgId, strMessageId, strCreateDate, False, strGrpSts, strStsRsn)
                                strGrpSts = "2003"
                            Else
                                m_UpdateStatusEbics(strOrgnlMsgId, strMessageId, strCreateDate, True)
                                strGrpSts = "2002"
                            End If

                            strOrgnlMsgId = strOrgnlMsgId + ":" + Entity_Name
                            m_UpdateStatus("IDFICEXT", strTpRecord, strMessageId, strCreateDate, strOrgnlMsgId, strGrpSts, strStsRsn)

                            strOrgnlMsgId = ""
                        End If

                    End While

                Finally
                    nextMessageSts = Nothing
                End Try

            End While

            nextMessage = Nothing
            ImplProcessStatusEbics = True

        Catch e As Exception
            nextMessageSts = Nothing
            nextMessage = Nothing
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[17008]" & e.Message & "<!--" & e.StackTrace & "-->")
            Else
                RaiseComException("[17008]" & e.Message)
            End If
        End Try
    End Function

    ''' <summary>
    ''' Mise à jour du status EBICS Accepté ou Rejeté pour le fichier PAIN.001 émis 
    ''' Basé sur le fichier PAIN.002 reçu en retour pour chaque PAIN.001 transmis
    ''' </summary>
    Private Sub m_UpdateStatusEbics(ByVal l_MessageID As String, ByVal l_RefID As String, ByVal l_Date As String, ByVal l_Status As Boolean, Optional ByVal l_StatusCode As String = "", Optional ByVal l_Reason As String = "")

        Dim l_cn As New Connection
        Dim l_cmd As New Command
        Dim l_rs As Recordset = Nothing
        Dim l_Sql As New StringBuilder("", 512)
        Dim l_nTransLevel As Integer = 0
        Dim l_RecordDateTime As Date = New Date
        Dim l_Observation As New StringBuilder("", 512)

        Try

            InitCommand(l_cmd, True)
            l_cn.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            l_cn.Open(Dsn_Fi)
            InitConnection(l_cn)
            l_cmd.ActiveConnection = l_cn
            l_nTransLevel = l_cn.BeginTrans()

            If Dsn_FiType = eDataBaseType.MSSQL Then
                l_Sql.Append("SELECT TOP 1 * FROM TAB_SEMAPHORE WITH (TABLOCKX)")
            ElseIf Dsn_FiType = eDataBaseType.MYSQL Then
                l_Sql.Append("LOCK TABLES TAB_SEMAPHORE WRITE")
            ElseIf Dsn_FiType = eDataBaseType.ORACLE Then
                l_Sql.Append("LOCK TABLE TAB_SEMAPHORE IN EXCLUSIVE MODE")
            End If

            l_cmd.CommandText = l_Sql.ToString
            l_cmd.Execute()
            l_Sql.Remove(0, l_Sql.Length)

            If l_Status Then
                l_Sql.Append("update HST_TRF set TYPE=0")
            Else

                l_Observation.Append("RRC[")
                l_Observation.Append(l_Reason)
                l_Observation.Append("][")
                l_Observation.Append(l_StatusCode)
                l_Observation.Append("]")

                l_Sql.Append("update HST_TRF set TYPE=2, PTCLIBRC='")
                l_Reason.Replace("'", "''")
                l_Sql.Append(l_Observation.ToString.Replace("'", "''"))
                l_Sql.Append("'")

            End If

            l_Sql.Append(" where MODETRF=0 and ACCES=0 and ORDERID='")
            l_Sql.Append(If(l_MessageID, "").Replace("'", "''"))
            l_Sql.Append("'")
            l_Sql.Append(" and VPNAME='")
            l_Sql.Append(Entity_Name)
            l_Sql.Append("'")
            l_Sql.Append(" and TYPE=3")

            l_cmd.CommandText = l_Sql.ToString
            l_cmd.Execute()
            l_Sql.Remove(0, l_Sql.Length)

            l_Sql.Append("INSERT INTO EVENT (DATETIME_EVT,TYPE_EVT,IDINT,NOMDOM,NOMMODULE,NOMUTILISATEUR,LIBELLE1) VALUES (")

            l_RecordDateTime = Date.Now
            l_Sql.Append(l_RecordDateTime.ToString("{\t\s \'yyyy-MM-dd HH:mm:ss\'}", DateTimeFormatInfo.InvariantInfo))
            l_RecordDateTime = Date.MinValue

            l_Sql.Append(",")
            l_Sql.Append("0")
            l_Sql.Append(",")
            l_Sql.Append("N'")
            l_Sql.Append(If(l_RefID, "").Replace("'", "''"))
            l_Sql.Append("',")
            l_Sql.Append("null")
            l_Sql.Append(",")
            l_Sql.Append("N'PSFEBICS'")
            l_Sql.Append(",")
            l_Sql.Append("null")
            l_Sql.Append(",")
            l_Sql.Append("N'Transfert reconciliation %r%nPartner:")
            l_Sql.Append(Entity_Name)
            l_Sql.Append(";%r%nOrderID:")
            l_Sql.Append(If(l_MessageID, "").Replace("'", "''"))

            If Not l_Status Then
                l_Sql.Append(";%r%nStatus:")
                l_Sql.Append(l_Observation.ToString.Replace("'", "''"))
            End If

            l_Sql.Append("')")
            l_cmd.CommandText = l_Sql.ToString
            l_cmd.Execute()

            l_cn.CommitTrans()
            If Dsn_FiType = eDataBaseType.MYSQL Then
                l_cmd.CommandText = "UNLOCK TABLES"
                l_cmd.Execute()
            End If

        Catch e As Exception

            If Dsn_FiType = eDataBaseType.MYSQL Then
                Try
                    l_cmd.CommandText = "UNLOCK TABLES"
                    l_cmd.Execute()
                Catch ex As Exception
                End Try
            End If

            FreeDbContext(l_rs, l_cmd, l_cn, l_nTransLevel)

            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[17009]" & e.Message & "<!--" & e.StackTrace & "-->[" + l_Sql.ToString + "]")
                l_Sql = Nothing
            Else
                RaiseComException("[17009]" & e.Message)
                l_Sql = Nothing
            End If
        End Try

        l_cmd = Nothing
        l_cn.Close()
        l_cn = Nothing
        l_Sql = Nothing
    End Sub

    ''' <summary>
    ''' liste de fichiers reçus par dtsComFi
    ''' </summary>
    Public Function ImplLstHstFile(ByVal p_strType As String, _
                                   ByVal p_strWhereRight As String, _
                                   ByVal p_strWhereFile As String, _
                                   ByVal p_strCurrentPage As String, _
                                   ByVal p_strPageSize As String) As String
        Dim l_sql As New StringBuilder("", 4096)
        Dim l_sqlCount As New StringBuilder("", 1024)
        Dim l_sqlRecord As New StringBuilder("", 1024)
        Dim l_sqlWhere As New StringBuilder("", 1024)
        Dim cn As New Connection
        Dim cmd As New Command
        Dim rs As Recordset = Nothing
        Dim tabRs As Array
        Dim nCount As Integer
        Dim nTransLevel As Integer = 0
        Dim l_bNoLimit As Boolean
        Dim l_bIsLimite As Boolean
        Dim l_nType As Long
        ImplLstHstFile = ""

        Try

            InitCommand(cmd, True)
            cn.CursorLocation = CursorLocationEnum.adUseClient
            cn.Open(Dsn_Fi)
            InitConnection(cn)

            cmd.ActiveConnection = cn

            OptionViewList("PAYEFR", "3", Entity_Name, cmd, l_bNoLimit, l_bIsLimite)

            If l_bNoLimit AndAlso Dsn_FiType = eDataBaseType.MSSQL Then
                cn.IsolationLevel = IsolationLevelEnum.adXactReadUncommitted
            End If

            If l_bIsLimite AndAlso String.IsNullOrEmpty(p_strPageSize) Then

                l_sql.Append(GetPagination(p_strCurrentPage, "20", If(Dsn_FiType = eDataBaseType.MSSQL, "SELECT 0 AS NUMELMNT", "SELECT 0 AS NUMELMNT FROM DUAL"), cmd, ""))

                cmd = Nothing
                cn.Close()
                cn = Nothing
                ImplLstHstFile = l_sql.ToString()
            Else

                If String.IsNullOrEmpty(p_strPageSize) Then
                    p_strPageSize = "20"
                End If

                nTransLevel = cn.BeginTrans()

                l_sqlWhere.Append(" PAYCORRID.IDTRSVIR IN (select VIR.IDTRSVIR from CAT_TRANS_PAY,CPTE,VIR ")
                l_sqlWhere.Append(p_strWhereRight)
                If Not Long.TryParse(p_strType, NumberStyles.Integer, CultureInfo.InvariantCulture, l_nType) Then
                    Throw New ArgumentException("Invalid type", "p_strType")
                End If
                l_sqlWhere.Append(" AND VIR.VIR_TYPE=")
                l_sqlWhere.Append(l_nType.ToString(CultureInfo.InvariantCulture))
                l_sqlWhere.Append(" AND VIR.VPNAME='")
                l_sqlWhere.Append(Entity_Name)
                l_sqlWhere.Append("') ")

                l_sqlCount.Append(" SELECT COUNT(*) AS NUMELMNT FROM (SELECT IDFIC FROM PAYCORRID WHERE ")
                l_sqlCount.Append(l_sqlWhere.ToString)
                l_sqlCount.Append(p_strWhereFile)
                l_sqlCount.Append(" GROUP BY IDFIC) TABFILE")

                l_sqlRecord.Append(" select PAYCORRID.IDFIC, TRN.CNTTRS, RM.CNTRM FROM PAYCORRID,(SELECT COUNT(*) AS CNTTRS,IDFIC FROM PAYCORRID GROUP BY IDFIC) TRN, (SELECT COUNT(*) AS CNTRM,TAB.IDFIC FROM (SELECT IDREMISE,IDFIC FROM PAYCORRID GROUP BY IDREMISE,IDFIC) TAB GROUP BY TAB.IDFIC) RM WHERE ")
                l_sqlRecord.Append(l_sqlWhere.ToString)
                l_sqlRecord.Append(p_strWhereFile)
                l_sqlRecord.Append(" AND PAYCORRID.IDFIC = TRN.IDFIC AND PAYCORRID.IDFIC = RM.IDFIC GROUP BY PAYCORRID.IDFIC, TRN.CNTTRS, RM.CNTRM ")

                l_sql.Append(GetPagination(p_strCurrentPage, p_strPageSize, l_sqlCount.ToString, cmd, ""))

                cmd.CommandText = LimiteRow(l_sqlRecord.ToString, p_strPageSize, p_strCurrentPage, "PAYCORRID.IDFIC DESC", Dsn_FiType)

                l_sqlRecord.Remove(0, l_sqlRecord.Length)

                rs = cmd.Execute()

                If Not rs.EOF Then
                    tabRs = rs.GetRows
                    rs.Close()
                    rs = Nothing

                    l_sql.Append("<lstincfile>")

                    For nCount = 0 To tabRs.GetLength(1) - 1
                        l_sql.Append("<row>")
                        l_sql.Append("<idfic>")
                        l_sql.Append(tabRs.GetValue(0, nCount).ToString)
                        l_sql.Append("</idfic>")
                        l_sql.Append("<nbtrs>")
                        l_sql.Append(tabRs.GetValue(1, nCount).ToString)
                        l_sql.Append("</nbtrs>")
                        l_sql.Append("<nbrm>")
                        l_sql.Append(tabRs.GetValue(2, nCount).ToString)
                        l_sql.Append("</nbrm>")
                        l_sql.Append("</row>")
                    Next
                    l_sql.Append("</lstincfile>")
                Else
                    rs = Nothing
                End If

                cmd = Nothing
                cn.RollbackTrans()
                cn.Close()
                cn = Nothing
                ImplLstHstFile = l_sql.ToString()
            End If
        Catch e As Exception
            FreeDbContext(rs, cmd, cn, nTransLevel)

            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[17010]" & e.Message & "<!--" & e.StackTrace & "-->")
            Else
                RaiseComException("[17010]" & e.Message)
            End If
        Finally
            l_sqlCount = Nothing
            l_sqlRecord = Nothing
            l_sql = Nothing
            l_sqlWhere = Nothing
        End Try
    End Function

End Class
