Imports ADODB
Imports System.Xml
Imports System.Text

Public Class ImplORDERPAY
    Inherits BASE

    Public Function ImplMdfOrderPay(ByRef p_objValues As REQUESTDATA, ByVal p_strFileData As String) As String
        Dim l_strRet As New StringBuilder("", 512)
        Dim l_strRqst As New StringBuilder("", 1024)
        Dim l_strFields As New StringBuilder("", 512)

        Dim l_objDomData As New XmlDocument
        Dim l_objNodeList As XmlNodeList

        Dim l_strImplDB As String
        Dim l_strImplInput As String
        Dim l_strImplRpt As String
        Dim l_strImplType As String
        Dim l_strFieldValue As String
        Dim l_strImplV As String
        Dim l_strImplRptField As String

        Dim l_oConnection As New ADODB.Connection
        Dim l_oCommand As New ADODB.Command
        Dim l_lngNumTrans As Integer = 0

        Dim l_lngNbField As Integer
        Dim i As Integer
        ImplMdfOrderPay = ""

        Try
            l_strRet.Append("<rpt>")
            l_objDomData.Load(p_strFileData)
            l_objNodeList = l_objDomData.SelectNodes("/page/tab/fields/f/db")

            l_lngNbField = l_objNodeList.Count
            i = 1
            For Each l_objNode As XmlNode In l_objNodeList
                l_strImplInput = l_objNode.SelectSingleNode("@input").InnerText
                l_strImplType = l_objNode.SelectSingleNode("@type").InnerText
                l_strImplRpt = l_objNode.SelectSingleNode("@rpt").InnerText
                l_strImplDB = l_objNode.SelectSingleNode(".").InnerText

                l_strImplV = l_objNode.SelectSingleNode("./../@v").InnerText
                l_strImplRptField = l_objNode.SelectSingleNode("./../@rpt").InnerText
                Dim l_strImplPK As String = l_objNode.SelectSingleNode("./../@pk").InnerText
                l_strFieldValue = ""

                If String.Compare(l_strImplPK, "0") = 0 AndAlso String.Compare(l_strImplDB, "REC_DATE") <> 0 AndAlso String.Compare(l_strImplDB, "DATE_TIME_CREAT") <> 0 AndAlso String.Compare(l_strImplDB, "RANDOM") <> 0 Then
                    If String.Compare(l_strImplV, "0") = 0 Then
                        m_SetHiddenValue(l_strFieldValue, l_strImplDB, "")
                    Else
                        If p_objValues.Item(l_strImplInput) Is Nothing Then
                            p_objValues.Item(l_strImplInput) = ""
                        End If
                        l_strFieldValue = p_objValues.Item(l_strImplInput).ToString
                        If String.Compare(l_strImplType, "DATE") = 0 Then
                            l_strFieldValue = CStrToDate(l_strFieldValue, GetThreadLocale(), "/"c).ToString("MM/dd/yyyy")
                        End If
                    End If

                    If String.Compare(l_strImplRptField, "1") = 0 Then
                        l_strRet.Append("<item i=" & Chr(34) & l_strImplRpt & Chr(34) & ">")
                        l_strRet.Append("<![CDATA[")
                        l_strRet.Append(p_objValues.Item(l_strImplRpt).ToString)
                        l_strRet.Append("]]>")
                        l_strRet.Append("</item>")
                    End If

                    FormatValue(l_strFieldValue, l_strImplType)

                    If l_strFields.Length > 0 Then
                        l_strFields.Append(",")
                    End If
                    l_strFields.Append(l_strImplDB)
                    l_strFields.Append("=")
                    l_strFields.Append(l_strFieldValue)
                End If
                i += 1
            Next

            'release the DOMDocument
            l_objDomData = Nothing
            l_objNodeList = Nothing

            InitCommand(l_oCommand, True)
            l_oConnection.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            l_oConnection.Open(Dsn_Fi)
            InitConnection(l_oConnection)

            l_oCommand.ActiveConnection = l_oConnection

            l_lngNumTrans = l_oConnection.BeginTrans
            l_strRqst.Append("UPDATE ORDERPAYDATA SET ")
            l_strRqst.Append(l_strFields.ToString)
            l_strRqst.Append(" WHERE IDTRSVIR = ")
            l_strRqst.Append(CLng(p_objValues.Item("IDTRS")).ToString)

            l_oCommand.CommandText = l_strRqst.ToString
            l_strRqst.Remove(0, l_strRqst.Length)

            l_oCommand.Execute()
            l_strRet.Append("<item i=" & Chr(34) & "IDTRS" & Chr(34) & ">")
            l_strRet.Append("<![CDATA[")
            l_strRet.Append(p_objValues.Item("IDTRS").ToString)
            l_strRet.Append("]]>")
            l_strRet.Append("</item>")

            UpdateTableStatus(l_oCommand, p_objValues.Item("IDTRS").ToString, "1", User_Name, FullUser_Name, p_objValues.Item("OBX_ACCOUNT").ToString, p_objValues.Item("AMOUNT").ToString, p_objValues.Item("CURRENCY").ToString, p_objValues.Item("OP_DATE").ToString, "", "ORDERPAYSTATUS", "")
            If Not String.IsNullOrEmpty(p_objValues.Item("NBFACTURE").ToString) Then
                m_CreateFact(p_objValues, l_oCommand, CLng(p_objValues.Item("IDTRS")))
            End If


            l_oConnection.CommitTrans()
            l_oCommand = Nothing
            l_oConnection.Close()
            l_oConnection = Nothing

            l_strRet.Append("</rpt>")
            ImplMdfOrderPay = l_strRet.ToString()
            Exit Function

        Catch ex As Exception
            l_objDomData = Nothing
            l_objNodeList = Nothing
            Dim l_oRs As ADODB.Recordset = Nothing
            FreeDbContext(l_oRs, l_oCommand, l_oConnection, l_lngNumTrans)
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[16024]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[16024]" & ex.Message)
            End If
        End Try
    End Function

    Public Function ImplCPEntityName(ByVal p_strEntity As String, Optional ByRef p_oCmd As ADODB.Command = Nothing) As String

        Dim l_strRet As String = ""
        Dim l_strRqst As New StringBuilder("", 256)
        Dim l_oConnection As New ADODB.Connection
        Dim l_oRs As ADODB.Recordset = Nothing
        Dim l_booCmdCreation As Boolean = False

        ImplCPEntityName = ""

        Try
            If CP_Type = 1 Then
                ImplCPEntityName = Entity_Name
                GoTo GestionErreur
            End If

            If p_oCmd Is Nothing Then
                l_booCmdCreation = True
                p_oCmd = New ADODB.Command

                InitCommand(p_oCmd, True)
                l_oConnection.CursorLocation = ADODB.CursorLocationEnum.adUseClient
                l_oConnection.Open(Dsn_Fi)
                InitConnection(l_oConnection)

                p_oCmd.ActiveConnection = l_oConnection

            End If

            l_strRqst.Append("SELECT NAME_CP FROM ENTITE WHERE VPNAME = '")
            l_strRqst.Append(Replace(p_strEntity, "'", "''"))
            l_strRqst.Append("'")

            p_oCmd.CommandText = l_strRqst.ToString

            l_oRs = p_oCmd.Execute()

            If Not l_oRs.EOF Then
                l_strRet = l_oRs.Fields("NAME_CP").Value.ToString
            End If

            l_oRs.Close()
            l_oRs = Nothing

            If l_booCmdCreation = True Then
                p_oCmd = Nothing
                l_oConnection.Close()
                l_oConnection = Nothing
            End If
            l_strRqst = Nothing
            ImplCPEntityName = l_strRet
        Catch ex As Exception
            l_strRqst = Nothing
            FreeDbContext(l_oRs, p_oCmd, l_oConnection, 0)
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[16021]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[16021]" & ex.Message)
            End If
        End Try
GestionErreur:
    End Function

    Public Function ImplCPFullEntityName(ByVal p_strEntity As String, Optional ByRef p_oCmd As ADODB.Command = Nothing) As String

        Dim l_strRet As String = ""
        Dim l_strRqst As New StringBuilder("", 256)
        Dim l_oConnection As New ADODB.Connection
        Dim l_oRs As ADODB.Recordset = Nothing
        Dim l_booCmdCreation As Boolean = False

        ImplCPFullEntityName = ""

        Try
            If CP_Type = 1 Then
                ImplCPFullEntityName = FullEntity_Name
                GoTo GestionErreur
            End If

            If p_oCmd Is Nothing Then
                l_booCmdCreation = True
                p_oCmd = New ADODB.Command

                InitCommand(p_oCmd, True)
                l_oConnection.CursorLocation = ADODB.CursorLocationEnum.adUseClient
                l_oConnection.Open(Dsn_Fi)
                InitConnection(l_oConnection)

                p_oCmd.ActiveConnection = l_oConnection

            End If

            l_strRqst.Append("SELECT E2.NOM FROM ENTITE E1, ENTITE E2 where  E1.NAME_CP = E2.VPNAME AND E1.VPNAME = '")
            l_strRqst.Append(Replace(p_strEntity, "'", "''"))
            l_strRqst.Append("'")

            p_oCmd.CommandText = l_strRqst.ToString

            l_oRs = p_oCmd.Execute()

            If Not l_oRs.EOF Then
                l_strRet = l_oRs.Fields("NOM").Value.ToString
            End If

            l_oRs.Close()
            l_oRs = Nothing

            If l_booCmdCreation = True Then
                p_oCmd = Nothing
                l_oConnection.Close()
                l_oConnection = Nothing
            End If

            ImplCPFullEntityName = l_strRet
        Catch ex As Exception
            If Not l_oRs Is Nothing Then
                If l_oRs.State <> ADODB.ObjectStateEnum.adStateClosed Then
                    l_oRs.Close()
                End If
                l_oRs = Nothing
            End If
            If l_booCmdCreation = True AndAlso Not p_oCmd Is Nothing Then
                p_oCmd = Nothing
            End If

            If Not l_oConnection Is Nothing Then
                If l_oConnection.State <> ADODB.ObjectStateEnum.adStateClosed Then
                    l_oConnection.Close()
                End If
                l_oConnection = Nothing
            End If

            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[16017]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[16017]" & ex.Message)
            End If

        End Try
GestionErreur:
    End Function

    Public Function ImplLstApplicant(ByVal p_strCurPage As String, ByVal p_strPageSize As String, Optional ByRef p_oCmd As ADODB.Command = Nothing) As String
        Dim l_strRet As New StringBuilder("", 1024)
        Dim l_strRqst As New StringBuilder("", 256)
        Dim l_strCntRqst As New StringBuilder("", 256)
        Dim l_oConnection As New ADODB.Connection
        Dim l_oRs As ADODB.Recordset = Nothing
        Dim l_avRs As Array
        Dim l_lngIdx As Integer
        Dim l_booCmdCreation As Boolean = False

        ImplLstApplicant = ""

        Try
            If p_oCmd Is Nothing Then
                l_booCmdCreation = True
                p_oCmd = New ADODB.Command

                InitCommand(p_oCmd, True)
                l_oConnection.CursorLocation = ADODB.CursorLocationEnum.adUseClient
                l_oConnection.Open(Dsn_Fi)
                InitConnection(l_oConnection)

                p_oCmd.ActiveConnection = l_oConnection
            End If

            'construct the count request
            l_strCntRqst.Append("select COUNT(*) AS NUMELMNT from ENTITE where ")
            l_strCntRqst.Append(" NAME_CP = '")
            l_strCntRqst.Append(Entity_Name)
            l_strCntRqst.Append("'")

            l_strRet.Append(GetPagination(p_strCurPage, p_strPageSize, l_strCntRqst.ToString, p_oCmd, ""))

            l_strRqst.Append("select VPNAME,NOM from ENTITE where ")
            l_strRqst.Append(" NAME_CP = '")
            l_strRqst.Append(Entity_Name)
            l_strRqst.Append("'")

            p_oCmd.CommandText = l_strRqst.ToString

            l_oRs = p_oCmd.Execute()

            If Not l_oRs.EOF Then
                If Not String.IsNullOrEmpty(p_strCurPage) Then
                    l_oRs.Move((CInt(p_strCurPage) - 1) * CInt(p_strPageSize))
                    l_avRs = l_oRs.GetRows(CInt(p_strPageSize))
                Else
                    l_avRs = l_oRs.GetRows(CInt(p_strPageSize))
                End If

                l_oRs.Close()
                l_oRs = Nothing

                l_strRet.Append("<lst>")
                For l_lngIdx = 0 To l_avRs.GetLength(1) - 1
                    l_strRet.Append("<row>")
                    l_strRet.Append("<n>")
                    l_strRet.Append("<![CDATA[")
                    l_strRet.Append(l_avRs.GetValue(0, l_lngIdx).ToString().Trim)
                    l_strRet.Append("]]>")
                    l_strRet.Append("</n>")
                    l_strRet.Append("<desc>")
                    l_strRet.Append("<![CDATA[")
                    l_strRet.Append(l_avRs.GetValue(1, l_lngIdx).ToString().Trim)
                    l_strRet.Append("]]>")
                    l_strRet.Append("</desc>")
                    l_strRet.Append("</row>")
                Next
                l_strRet.Append("</lst>")
            Else
                l_oRs.Close()
                l_oRs = Nothing
            End If

            If l_booCmdCreation = True Then
                p_oCmd = Nothing
                l_oConnection.Close()
                l_oConnection = Nothing
            End If
            l_strRqst = Nothing
            l_strCntRqst = Nothing
            ImplLstApplicant = l_strRet.ToString
        Catch ex As Exception
            l_strRqst = Nothing
            l_strCntRqst = Nothing
            l_strRet = Nothing
            FreeDbContext(l_oRs, p_oCmd, l_oConnection, 0)
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[16000]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[16000]" & ex.Message)
            End If
        End Try


    End Function

    Public Function ImplLstCat() As String

        Dim l_strRet As New StringBuilder("", 1024)
        Dim l_strRqst As New StringBuilder("", 256)
        Dim l_oConnection As New ADODB.Connection
        Dim l_oCommand As New ADODB.Command
        Dim l_oRs As ADODB.Recordset = Nothing

        ImplLstCat = ""
        Try
            InitCommand(l_oCommand, True)
            l_oConnection.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            l_oConnection.Open(Dsn_Fi)
            InitConnection(l_oConnection)

            l_oCommand.ActiveConnection = l_oConnection

            'contruct the request
            l_strRqst.Append("select IDCAT,LIBELLE,TYPETRANS from CAT_TRANS_PAY where ")
            l_strRqst.Append(" VPNAME = '")
            l_strRqst.Append(Entity_Name)
            l_strRqst.Append("'")

            l_strRqst.Append(" AND TYPETRANS in (2,3,4)")

            l_oCommand.CommandText = l_strRqst.ToString

            l_oRs = l_oCommand.Execute()
            l_strRet.Append("<cat>")
            While Not l_oRs.EOF
                l_strRet.Append("<row>")
                l_strRet.Append("<id>")
                l_strRet.Append(l_oRs.Fields("IDCAT").Value.ToString)
                l_strRet.Append("</id>")
                l_strRet.Append("<desc>")
                l_strRet.Append("<![CDATA[")
                l_strRet.Append(l_oRs.Fields("LIBELLE").Value.ToString)
                l_strRet.Append("]]>")
                l_strRet.Append("</desc>")
                l_strRet.Append("<t>")
                l_strRet.Append(l_oRs.Fields("TYPETRANS").Value.ToString)
                l_strRet.Append("</t>")
                l_strRet.Append("</row>")

                l_oRs.MoveNext()
            End While
            l_strRet.Append("</cat>")

            l_oRs = Nothing
            l_oCommand = Nothing
            l_oConnection.Close()
            l_oConnection = Nothing

            l_strRqst = Nothing
            ImplLstCat = l_strRet.ToString
        Catch ex As Exception
            l_strRet = Nothing
            l_strRqst = Nothing
            FreeDbContext(l_oRs, l_oCommand, l_oConnection, 0)

            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[16001]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[16001]" & ex.Message)
            End If
        End Try
    End Function

    Public Function ImplLstDefCatRule(ByVal p_strCatName As String, ByVal p_strDefType As String, ByVal p_strCurrentPage As String, ByVal p_strPageSize As String, Optional ByVal p_strNbRef As String = "", Optional ByVal p_strNbRefRmv As String = "", Optional ByVal p_NbRefAll As String = "") As String
        Dim l_strRet As New StringBuilder("", 4096)
        Dim l_strCntRqst As New StringBuilder("", 1024)
        Dim l_strRqst As New StringBuilder("", 1024)
        Dim l_strRqstRef As New StringBuilder("", 256)
        Dim l_oConnection As New ADODB.Connection
        Dim l_oCommand As New ADODB.Command
        Dim l_oRs As ADODB.Recordset = Nothing
        Dim l_avDef As Array
        Dim l_lngIdx As Integer


        ImplLstDefCatRule = ""

        Try
            InitCommand(l_oCommand, True)
            l_oConnection.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            l_oConnection.Open(Dsn_Fi)
            InitConnection(l_oConnection)

            l_oCommand.ActiveConnection = l_oConnection

            'contruct the request
            l_strRqst.Append("select ORDERPAYDEF.IDDEF, ORDERPAYDEF.IDCAT, ORDERPAYDEF.APPLICANT, ORDERPAYDEF.CURRENCY, ORDERPAYDEF.BKPAYEE, ORDERPAYDEF.IDCATCORRESP, ORDERPAYDEF.TYPE, C1.LIBELLE from CAT_TRANS_PAY,ORDERPAYDEF ")
            l_strRqst.Append(" LEFT OUTER JOIN CAT_TRANS_PAY C1 ON C1.TYPETRANS in (2,3,4) AND C1.IDCAT = ORDERPAYDEF.IDCATCORRESP")
            l_strRqst.Append(" where CAT_TRANS_PAY.VPNAME = '")
            l_strRqst.Append(Entity_Name)
            l_strRqst.Append("'")
            l_strRqst.Append(" AND CAT_TRANS_PAY.TYPETRANS = 7")
            l_strRqst.Append(" AND ORDERPAYDEF.TYPE = ")
            l_strRqst.Append(CLng(p_strDefType).ToString)

            'ajout du nom de catégorie dans la clause WHERE
            l_strRqst.Append(" AND CAT_TRANS_PAY.LIBELLE = N'")
            l_strRqst.Append(p_strCatName.Replace("'", "''"))
            l_strRqst.Append("'")

            l_strRqst.Append(" AND ORDERPAYDEF.IDCAT = CAT_TRANS_PAY.IDCAT ORDER BY ORDERPAYDEF.APPLICANT ASC")

            'pagination
            'construct the count request
            l_strCntRqst.Append("select COUNT(*) AS NUMELMNT from CAT_TRANS_PAY,ORDERPAYDEF ")
            l_strCntRqst.Append(" LEFT OUTER JOIN CAT_TRANS_PAY C1 ON C1.TYPETRANS in (2,3,4) AND C1.IDCAT = ORDERPAYDEF.IDCATCORRESP")
            l_strCntRqst.Append(" where CAT_TRANS_PAY.VPNAME = '")
            l_strCntRqst.Append(Entity_Name)
            l_strCntRqst.Append("'")
            l_strCntRqst.Append(" AND CAT_TRANS_PAY.TYPETRANS = 7")
            l_strCntRqst.Append(" AND ORDERPAYDEF.TYPE = ")
            l_strCntRqst.Append(CLng(p_strDefType).ToString)
            l_strCntRqst.Append(" AND CAT_TRANS_PAY.LIBELLE = N'")
            l_strCntRqst.Append(p_strCatName.Replace("'", "''"))
            l_strCntRqst.Append("'")
            l_strCntRqst.Append(" AND ORDERPAYDEF.IDCAT = CAT_TRANS_PAY.IDCAT ")

            l_strRet.Append("<values>")

            l_strRet.Append("<nb_ref><![CDATA[")
            l_strRet.Append(p_strNbRef)
            l_strRet.Append("]]></nb_ref>")
            l_strRet.Append("<nb_ref_rmv><![CDATA[")
            l_strRet.Append(p_strNbRefRmv)
            l_strRet.Append("]]></nb_ref_rmv>")
            l_strRet.Append("<nb_ref_all><![CDATA[")
            l_strRet.Append(p_NbRefAll.Trim)
            l_strRet.Append("]]></nb_ref_all>")

            l_strRet.Append("<nb_ref_rq><![CDATA[")

            l_strRqstRef.Append("select ORDERPAYDEF.IDDEF from CAT_TRANS_PAY,ORDERPAYDEF ")
            l_strRqstRef.Append(" LEFT OUTER JOIN CAT_TRANS_PAY C1 ON C1.TYPETRANS in (2,3,4) AND C1.IDCAT = ORDERPAYDEF.IDCATCORRESP")


            l_strRqstRef.Append(" where CAT_TRANS_PAY.VPNAME = '")
            l_strRqstRef.Append(Entity_Name)
            l_strRqstRef.Append("'")
            l_strRqstRef.Append(" AND CAT_TRANS_PAY.TYPETRANS = 7")
            l_strRqstRef.Append(" AND ORDERPAYDEF.TYPE = ")
            l_strRqstRef.Append(CLng(p_strDefType).ToString)
            l_strRqstRef.Append(" AND CAT_TRANS_PAY.LIBELLE = N'")
            l_strRqstRef.Append(p_strCatName.Replace("'", "''"))
            l_strRqstRef.Append("'")
            l_strRqstRef.Append(" AND ORDERPAYDEF.IDCAT = CAT_TRANS_PAY.IDCAT ")

            l_strRet.Append(TxtToBase64(l_strRqstRef.ToString))
            l_strRet.Append("]]></nb_ref_rq>")
            l_strRet.Append("</values>")

            l_strRet.Append(GetPagination(p_strCurrentPage, p_strPageSize, l_strCntRqst.ToString, l_oCommand, ""))
            l_oCommand.CommandText = l_strRqst.ToString
            l_strRqst.Remove(0, l_strRqst.Length)

            l_oRs = l_oCommand.Execute()

            If Not l_oRs.EOF Then
                If Not String.IsNullOrEmpty(p_strCurrentPage) Then
                    l_oRs.Move((CInt(p_strCurrentPage) - 1) * CInt(p_strPageSize))
                    l_avDef = l_oRs.GetRows(CInt(p_strPageSize))
                Else
                    l_avDef = l_oRs.GetRows(CInt(p_strPageSize))
                End If

                l_oRs.Close()
                l_oRs = Nothing

                l_strRet.Append("<lstdef>")
                For l_lngIdx = 0 To l_avDef.GetLength(1) - 1
                    l_strRet.Append("<row id=" & Chr(34) & l_avDef.GetValue(0, l_lngIdx).ToString & Chr(34) & ">")
                    l_strRet.Append("<idcat>")
                    l_strRet.Append(l_avDef.GetValue(1, l_lngIdx).ToString)
                    l_strRet.Append("</idcat>")
                    l_strRet.Append("<app>")

                    l_strRet.Append("<![CDATA[")
                    l_strRet.Append(l_avDef.GetValue(2, l_lngIdx).ToString)
                    l_strRet.Append("]]>")

                    l_strRet.Append("</app>")
                    l_strRet.Append("<cur>")
                    l_strRet.Append(l_avDef.GetValue(3, l_lngIdx).ToString)
                    l_strRet.Append("</cur>")
                    l_strRet.Append("<pbp>")
                    l_strRet.Append(l_avDef.GetValue(4, l_lngIdx).ToString)
                    l_strRet.Append("</pbp>")
                    l_strRet.Append("<idcatcorresp id=" & Chr(34) & l_avDef.GetValue(5, l_lngIdx).ToString & Chr(34) & ">")
                    l_strRet.Append("<![CDATA[")
                    l_strRet.Append(l_avDef.GetValue(7, l_lngIdx).ToString)
                    l_strRet.Append("]]>")
                    l_strRet.Append("</idcatcorresp>")
                    l_strRet.Append("<t>")
                    l_strRet.Append(l_avDef.GetValue(6, l_lngIdx).ToString)
                    l_strRet.Append("</t>")
                    l_strRet.Append("</row>")
                Next
                l_strRet.Append("</lstdef>")
            Else
                l_oRs = Nothing
            End If

            l_oCommand = Nothing
            l_oConnection.Close()
            l_oConnection = Nothing

            l_strCntRqst = Nothing
            l_strRqst = Nothing
            l_strRqstRef = Nothing

            ImplLstDefCatRule = l_strRet.ToString
        Catch ex As Exception
            l_strRet = Nothing
            FreeDbContext(l_oRs, l_oCommand, l_oConnection, 0)

            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[16002]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[16002]" & ex.Message)
            End If
        End Try

    End Function

End Class
