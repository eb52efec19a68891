Imports System.IO
Imports System.Text
Imports ADODB
Imports System.Xml
Imports System.Xml.XPath

Public Class ImplBeneficiary
    Inherits BASE


    '##ModelId=56BCF2A800CF
    Private Function m_GetCreaBenefOpt(ByVal p_strEntity As String, ByRef p_oCmd As Command) As String

        Dim l_oRs As Recordset = Nothing
        Dim l_strTemp As New StringBuilder("", 512)
        Dim l_strResXml As New StringBuilder("", 1024)

        m_GetCreaBenefOpt = ""

        Try

            l_strTemp.Append("SELECT BENEFFICREA.STATUSBENEF,BENEFFICREA.ACCESSBENEF FROM BENEFFICREA WHERE BENEFFICREA.VPNAME='")
            l_strTemp.Append(p_strEntity.Replace("'", "''"))
            l_strTemp.Append("'")
            p_oCmd.CommandText = l_strTemp.ToString()
            l_oRs = p_oCmd.Execute()
            l_strResXml.Append("<opt>")
            If Not l_oRs.EOF Then
                l_strResXml.Append("<actif>")
                l_strResXml.Append(l_oRs.Fields("STATUSBENEF").Value)
                l_strResXml.Append("</actif>")
                l_strResXml.Append("<acccess>")
                l_strResXml.Append(l_oRs.Fields("ACCESSBENEF").Value)
                l_strResXml.Append("</acccess>")
            End If
            l_strResXml.Append("</opt>")
            l_oRs.Close()
            l_oRs = Nothing
            l_strTemp = Nothing
            m_GetCreaBenefOpt = l_strResXml.ToString()
        Catch e As System.Exception
            l_strTemp = Nothing
            l_strResXml = Nothing
            If WriteStackTrace Then
                RaiseComException("[18004]" & e.Message)
            Else
                WriteStackTrace = True
                RaiseComException("[18004]" & e.Message & "<!--" & e.StackTrace & "-->")
            End If
        End Try

    End Function

    '##ModelId=56BCF2A8017C
    Private Function m_LstGrp(ByRef p_oCmd As Command) As String


        Dim l_oRs As Recordset = Nothing
        Dim l_strTemp As New StringBuilder("", 512)
        Dim l_strResXml As New StringBuilder("", 1024)

        m_LstGrp = ""

        Try

            l_strTemp.Append("SELECT GRP_BENEF.IDGRP,GRP_BENEF.LIBELLE FROM GRP_BENEF WHERE GRP_BENEF.VPNAME='")
            l_strTemp.Append(Entity_Name)
            l_strTemp.Append("' and GRP_BENEF.IDGRP not in (select IDGRP from AUTOACCBENE where AUTOACCBENE.VUNAME='")
            l_strTemp.Append(User_Name)
            l_strTemp.Append("')")
            p_oCmd.CommandText = l_strTemp.ToString()
            l_oRs = p_oCmd.Execute()
            l_strResXml.Append("<lstgrp>")
            While Not l_oRs.EOF
                l_strResXml.Append("<row>")
                l_strResXml.Append("<idgrp>")
                l_strResXml.Append(l_oRs.Fields("IDGRP").Value)
                l_strResXml.Append("</idgrp>")
                l_strResXml.Append("<desc><![CDATA[")
                l_strResXml.Append(l_oRs.Fields("LIBELLE").Value)
                l_strResXml.Append("]]></desc>")
                l_strResXml.Append("</row>")
                l_oRs.MoveNext()
            End While
            l_strResXml.Append("</lstgrp>")
            l_oRs.Close()
            l_oRs = Nothing
            l_strTemp = Nothing
            m_LstGrp = l_strResXml.ToString()

        Catch e As System.Exception
            l_strTemp = Nothing
            l_strResXml = Nothing
            FreeDbContext(l_oRs, Nothing, Nothing, 0)
            If WriteStackTrace Then
                RaiseComException("[18001]" & e.Message)
            Else
                WriteStackTrace = True
                RaiseComException("[18001]" & e.Message & "<!--" & e.StackTrace & "-->")
            End If
        End Try

    End Function


    '##ModelId=56BCF2A80103
    Public Function ImplLstBenefAccess(ByVal p_strEntity As String, ByVal p_strCurrentPage As String, ByVal p_strPageSize As String, Optional ByVal p_strNbRef As String = "", Optional ByVal p_strNbRefRmv As String = "", Optional ByVal p_NbRefAll As String = "", Optional ByVal p_strGrp As String = "") As String


        Dim l_strResXml As New StringBuilder("", 1024)
        Dim l_strSQLWhere As New StringBuilder("", 256)
        Dim l_strWhere As New StringBuilder("", 256)
        Dim l_strSQLQuery As New StringBuilder("", 256)
        Dim l_oConn As Connection = New Connection()
        Dim l_oCmd As Command = New Command()
        Dim l_oRs As Recordset = Nothing
        Dim l_arrValues As Array
        Dim l_iIdx As Integer
        Dim l_strTempNomenclature As New StringBuilder("", 256)
        Dim l_oOrderPayImpl As New ORDERPAY()

        ImplLstBenefAccess = ""

        Try
            InitCommand(l_oCmd, True)
            l_oConn.CursorLocation = CursorLocationEnum.adUseClient

            l_oConn.Open(Dsn_Fi)
            InitConnection(l_oConn)
            l_oCmd.ActiveConnection = l_oConn

            'Liste des beneficiaires
            If Not String.IsNullOrEmpty(p_strEntity) Then

                If Not String.IsNullOrEmpty(p_strGrp) Then

                    l_strSQLWhere.Append(" AND BENEF.BENEF_NAME IN (SELECT GRP_BENEF_LIST.BENEF_NAME FROM GRP_BENEF_LIST WHERE GRP_BENEF_LIST.IDGRP='")
                    l_strSQLWhere.Append(p_strGrp.Replace("'", "''"))
                    l_strSQLWhere.Append("' AND GRP_BENEF_LIST.VPNAME='")
                    l_strSQLWhere.Append(Entity_Name)
                    l_strSQLWhere.Append("')")

                End If

                l_strWhere.Append(" select COUNT(distinct BENEF.BENEF_NAME) AS NUMELMNT from BENEF LEFT OUTER JOIN BENEFFIACCESS ON BENEFFIACCESS.BENEF_NAME = BENEF.BENEF_NAME AND BENEFFIACCESS.VPNAME = '")
                l_strWhere.Append(p_strEntity.Replace("'", "''"))
                l_strWhere.Append("' where ")
                l_strWhere.Append(" BENEF.VPNAME = '")
                l_strWhere.Append(Entity_Name)
                l_strWhere.Append("'")
                If l_strSQLWhere.Length <> 0 Then
                    l_strWhere.Append(l_strSQLWhere.ToString())
                End If

                l_strSQLQuery.Append(" select distinct BENEF.BENEF_NAME,BENEF.BENEF_LABEL,CASE WHEN BENEFFIACCESS.BENEF_NAME IS NULL THEN 0 ELSE 1 END AS ACC,BENEF.BENEF_BANK_COUNTRY,BENEF.BENEF_RIB,BENEF.BENEF_BANK_NAME,BENEF.SOURCE from BENEF LEFT OUTER JOIN BENEFFIACCESS ON BENEFFIACCESS.BENEF_NAME = BENEF.BENEF_NAME AND BENEFFIACCESS.VPNAME = '")
                l_strSQLQuery.Append(p_strEntity.Replace("'", "''"))
                l_strSQLQuery.Append("' where ")
                l_strSQLQuery.Append(" BENEF.VPNAME = '")
                l_strSQLQuery.Append(Entity_Name)
                l_strSQLQuery.Append("'")
                If l_strSQLWhere.Length <> 0 Then
                    l_strSQLQuery.Append(l_strSQLWhere.ToString())
                End If

                l_strResXml.Append("<values>")
                l_strResXml.Append("<nb_ref><![CDATA[")
                l_strResXml.Append(p_strNbRef)
                l_strResXml.Append("]]></nb_ref>")
                l_strResXml.Append("<nb_ref_rmv><![CDATA[")
                l_strResXml.Append(p_strNbRefRmv)
                l_strResXml.Append("]]></nb_ref_rmv>")
                l_strResXml.Append("<nb_ref_all><![CDATA[")
                l_strResXml.Append(p_NbRefAll.Trim)
                l_strResXml.Append("]]></nb_ref_all>")
                l_strResXml.Append("<nb_ref_rq><![CDATA[")
                l_strTempNomenclature.Append("SELECT distinct BENEF.BENEF_NAME FROM BENEF LEFT OUTER JOIN BENEFFIACCESS ON BENEFFIACCESS.BENEF_NAME = BENEF.BENEF_NAME AND BENEFFIACCESS.VPNAME = '")
                l_strTempNomenclature.Append(p_strEntity.Replace("'", "''"))
                l_strTempNomenclature.Append("' where ")
                l_strTempNomenclature.Append(" BENEF.VPNAME = '")
                l_strTempNomenclature.Append(Entity_Name)
                l_strTempNomenclature.Append("'")
                If l_strSQLWhere.Length <> 0 Then
                    l_strTempNomenclature.Append(l_strSQLWhere.ToString())
                End If
                l_strResXml.Append(TxtToBase64(l_strTempNomenclature.ToString()))
                l_strResXml.Append("]]></nb_ref_rq>")
                l_strResXml.Append("</values>")
                l_strResXml.Append(GetPagination(p_strCurrentPage, p_strPageSize, l_strWhere.ToString(), l_oCmd, ""))

                l_oCmd.CommandText = l_strSQLQuery.ToString()


                l_strSQLQuery.Remove(0, l_strSQLQuery.Length)
                l_oRs = l_oCmd.Execute()

                If Not l_oRs.EOF Then
                    If Not String.IsNullOrEmpty(p_strCurrentPage) Then
                        l_oRs.Move((CInt(p_strCurrentPage) - 1) * CInt(p_strPageSize))
                        l_arrValues = l_oRs.GetRows(CInt(p_strPageSize))
                    Else
                        l_arrValues = l_oRs.GetRows(CInt(p_strPageSize))
                    End If
                    l_oRs.Close()
                    l_oRs = Nothing

                    l_strResXml.Append("<benef>")
                    For l_iIdx = 0 To l_arrValues.GetLength(1) - 1
                        l_strResXml.Append("<row a=""")
                        l_strResXml.Append(l_arrValues.GetValue(2, l_iIdx))
                        l_strResXml.Append(""">")
                        l_strResXml.Append("<id>")
                        l_strResXml.Append(GetStrToId(l_arrValues.GetValue(0, l_iIdx).ToString))
                        l_strResXml.Append("</id>")
                        l_strResXml.Append("<desc><![CDATA[")
                        l_strResXml.Append(l_arrValues.GetValue(0, l_iIdx))
                        l_strResXml.Append("-")
                        l_strResXml.Append(l_arrValues.GetValue(1, l_iIdx))
                        l_strResXml.Append("]]></desc>")
                        l_strResXml.Append("<bankid><![CDATA[")
                        l_strResXml.Append(l_arrValues.GetValue(3, l_iIdx))
                        l_strResXml.Append(l_arrValues.GetValue(4, l_iIdx))
                        l_strResXml.Append("]]></bankid>")
                        l_strResXml.Append("<bankname><![CDATA[")
                        l_strResXml.Append(l_arrValues.GetValue(5, l_iIdx))
                        l_strResXml.Append("]]></bankname>")
                        l_strResXml.Append("<bankcountry><![CDATA[")
                        l_strResXml.Append(l_arrValues.GetValue(3, l_iIdx))
                        l_strResXml.Append("]]></bankcountry>")
                        If CInt(l_arrValues.GetValue(6, l_iIdx)) = 0 Then
                            l_strResXml.Append("<src>0</src>")
                        Else
                            l_strResXml.Append("<src>1</src>")
                        End If
                        l_strResXml.Append("</row>")
                    Next
                    l_strResXml.Append("</benef>")
                Else
                    l_oRs = Nothing
                End If

            End If

            l_oOrderPayImpl.Entity_Name = Entity_Name
            l_strResXml.Append(l_oOrderPayImpl.ImplLstApplicant("1", "1000", l_oCmd))
            l_oOrderPayImpl = Nothing

            'Liste des groupes de beneficiaires
            l_strResXml.Append(m_LstGrp(l_oCmd))

            'Options de créations de beneficiaires
            l_strResXml.Append(m_GetCreaBenefOpt(p_strEntity, l_oCmd))

            l_oCmd = Nothing

            l_oConn.Close()
            l_oConn = Nothing

            l_strWhere = Nothing
            l_strSQLQuery = Nothing
            l_strTempNomenclature = Nothing

            ImplLstBenefAccess = l_strResXml.ToString()

        Catch e As System.Exception
            l_strResXml = Nothing
            l_oOrderPayImpl = Nothing
            l_strWhere = Nothing
            l_strSQLQuery = Nothing
            l_strTempNomenclature = Nothing
            FreeDbContext(l_oRs, l_oCmd, l_oConn, 0)
            If WriteStackTrace Then
                RaiseComException("[18000]" & e.Message)
            Else
                WriteStackTrace = True
                RaiseComException("[18000]" & e.Message & "<!--" & e.StackTrace & "-->")
            End If
        End Try

    End Function

    '##ModelId=56BCF2A8004E
    Public Sub ImplSetBenefAccess(ByVal p_strEntity As String, ByRef p_arrValues As REQUESTDATA)

        Dim l_oConn As Connection = New Connection()
        Dim l_oCmd As Command = New Command()
        Dim l_strSQLQuery As New StringBuilder("", 512)
        Dim l_arrBenef As String() = Nothing
        Dim l_strTemp As New StringBuilder("", 3072)
        Dim l_strNbRef As String = ""
        Dim l_strNbRefRmv As String = ""
        Dim l_strNbRefAll As String = ""
        Dim l_strNbRefRq As String = ""
        Dim l_lngTransID As Integer = 0

        Try

            InitCommand(l_oCmd, True)
            l_oConn.CursorLocation = CursorLocationEnum.adUseClient
            l_oConn.Open(Dsn_Fi)
            InitConnection(l_oConn)

            l_oCmd.ActiveConnection = l_oConn

            l_lngTransID = l_oConn.BeginTrans()
            If Not p_arrValues.Item("NB_REF") Is Nothing Then
                l_strNbRef = p_arrValues.Item("NB_REF").ToString
            End If
            If Not p_arrValues.Item("NB_REF_RMV") Is Nothing Then
                l_strNbRefRmv = p_arrValues.Item("NB_REF_RMV").ToString
            End If
            If Not p_arrValues.Item("NB_REF_ALL") Is Nothing Then
                l_strNbRefAll = p_arrValues.Item("NB_REF_ALL").ToString
            End If
            If Not p_arrValues.Item("NB_REF_RQ") Is Nothing Then
                l_strNbRefRq = Base64ToTxt(p_arrValues.Item("NB_REF_RQ").ToString)
            End If

            goAsyncMode(l_strNbRefAll, l_strNbRefRq, l_strNbRefRmv, l_strNbRef, l_strTemp, l_arrBenef, l_oCmd, "BENEFFIACCESS", "BENEFFIACCESS.BENEF_NAME", Chr(39), True)

            If String.Compare(l_strNbRefAll, "ALL") = 0 And Not String.IsNullOrEmpty(l_strNbRefRq) Then

                l_strSQLQuery.Append(" DELETE FROM BENEFFIACCESS WHERE BENEFFIACCESS.BENEF_NAME in (")
                l_strSQLQuery.Append(l_strNbRefRq)
                l_strSQLQuery.Append(") ")
                l_strSQLQuery.Append(" AND BENEFFIACCESS.VPNAME = '")
                l_strSQLQuery.Append(p_strEntity.Replace("'", "''"))
                l_strSQLQuery.Append("'")
                l_oCmd.CommandText = l_strSQLQuery.ToString()
                l_strSQLQuery.Remove(0, l_strSQLQuery.Length)
                l_oCmd.Execute()

                l_strSQLQuery.Append(" INSERT INTO BENEFFIACCESS (VPNAME,BENEF_NAME) SELECT '")
                l_strSQLQuery.Append(p_strEntity.Replace("'", "''"))
                l_strSQLQuery.Append("',BENEF.BENEF_NAME FROM BENEF WHERE BENEF.BENEF_NAME in (")
                l_strSQLQuery.Append(l_strNbRefRq)
                l_strSQLQuery.Append(") ")
                l_strSQLQuery.Append(" AND BENEF.VPNAME = '")
                l_strSQLQuery.Append(Entity_Name)
                l_strSQLQuery.Append("'")
                If l_strTemp.Length <> 0 Then
                    l_strSQLQuery.Append(" and BENEF.BENEF_NAME not in (")
                    l_strSQLQuery.Append(l_strTemp.ToString())
                    l_strSQLQuery.Append(")")
                End If
                l_oCmd.CommandText = l_strSQLQuery.ToString()
                l_oCmd.Execute()

            End If

            l_oConn.CommitTrans()

            'Fermeture de la connection a la base
            l_oCmd = Nothing
            l_oConn.Close()
            l_oConn = Nothing
            l_strSQLQuery = Nothing
            l_strTemp = Nothing

        Catch e As System.Exception
            l_strSQLQuery = Nothing
            l_strTemp = Nothing
            Dim l_oRs As Recordset = Nothing
            FreeDbContext(l_oRs, l_oCmd, l_oConn, l_lngTransID)
            If WriteStackTrace Then
                RaiseComException("[18002]" & e.Message)
            Else
                WriteStackTrace = True
                RaiseComException("[18002]" & e.Message & "<!--" & e.StackTrace & "-->")
            End If
        End Try

    End Sub


    '##ModelId=56BCF2A803B9
    Public Sub ImplSetCreaBenefOption(ByVal p_strEntity As String, ByRef p_arrValues As REQUESTDATA)

        Dim l_oConn As Connection = New Connection()
        Dim l_oCmd As Command = New Command()
        Dim l_strSQLQuery As New StringBuilder("", 512)
        Dim l_strTemp As New StringBuilder("", 3072)
        Dim l_strStatus As String = ""
        Dim l_strAccess As String = ""
        Dim l_lngTransID As Integer = 0

        Try

            InitCommand(l_oCmd, True)
            l_oConn.CursorLocation = CursorLocationEnum.adUseClient
            l_oConn.Open(Dsn_Fi)
            InitConnection(l_oConn)

            l_oCmd.ActiveConnection = l_oConn

            l_lngTransID = l_oConn.BeginTrans()
            l_strStatus = p_arrValues.Item("ACTIF").ToString
            l_strAccess = p_arrValues.Item("ACCESS").ToString

            l_strSQLQuery.Append(" DELETE FROM BENEFFICREA WHERE BENEFFICREA.VPNAME = ?")
            l_oCmd.CommandText = l_strSQLQuery.ToString()
            l_strSQLQuery.Remove(0, l_strSQLQuery.Length)
            l_oCmd.Parameters.Append(l_oCmd.CreateParameter("VPNAME", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 128, p_strEntity))
            l_oCmd.Execute()
            l_oCmd.Parameters.Delete("VPNAME")


            l_strSQLQuery.Append(" INSERT INTO BENEFFICREA (VPNAME,STATUSBENEF,ACCESSBENEF) VALUES (?,?,?)")
            l_oCmd.CommandText = l_strSQLQuery.ToString()
            l_oCmd.Parameters.Append(l_oCmd.CreateParameter("VPNAME", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 128, p_strEntity))
            l_oCmd.Parameters.Append(l_oCmd.CreateParameter("STATUSBENEF", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 255, l_strStatus))
            l_oCmd.Parameters.Append(l_oCmd.CreateParameter("ACCESSBENEF", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 255, l_strAccess))
            l_oCmd.Execute()


            l_oConn.CommitTrans()

            'Fermeture de la connection a la base
            l_oCmd = Nothing
            l_oConn.Close()
            l_oConn = Nothing
            l_strSQLQuery = Nothing

        Catch e As System.Exception
            l_strSQLQuery = Nothing
            Dim l_oRs As Recordset = Nothing
            FreeDbContext(l_oRs, l_oCmd, l_oConn, l_lngTransID)
            If WriteStackTrace Then
                RaiseComException("[18003]" & e.Message)
            Else
                WriteStackTrace = True
                RaiseComException("[18003]" & e.Message & "<!--" & e.StackTrace & "-->")
            End If
        End Try

    End Sub

    Public Function ImplLstUsrCreaBenef(ByVal p_strCurrentPage As String, ByVal p_strPageSize As String, Optional ByVal p_strNbRef As String = "", Optional ByVal p_strNbRefRmv As String = "", Optional ByVal p_NbRefAll As String = "") As String


        Dim l_strResXml As New StringBuilder("", 1024)
        Dim l_strSQLWhere As New StringBuilder("", 256)
        Dim l_strSQLQuery As New StringBuilder("", 256)
        Dim l_oConn As Connection = New Connection()
        Dim l_oCmd As Command = New Command()
        Dim l_oRs As Recordset = Nothing
        Dim l_arrValues As Array
        Dim l_iIdx As Integer
        Dim l_strTempNomenclature As New StringBuilder("", 256)

        ImplLstUsrCreaBenef = ""

        Try
            InitCommand(l_oCmd, True)
            l_oConn.CursorLocation = CursorLocationEnum.adUseClient
            l_oConn.Open(Dsn_Fi)
            InitConnection(l_oConn)
            l_oCmd.ActiveConnection = l_oConn
            l_strSQLWhere.Append(" select COUNT(*) AS NUMELMNT from UTILS LEFT OUTER JOIN BENEFUSRCREA ON BENEFUSRCREA.VUNAME = UTILS.VUNAME AND BENEFUSRCREA.VPNAME = '")
            l_strSQLWhere.Append(Entity_Name)
            l_strSQLWhere.Append("' where ")
            l_strSQLWhere.Append(" UTILS.VPNAME = '")
            l_strSQLWhere.Append(Entity_Name)
            l_strSQLWhere.Append("'")
            l_strSQLQuery.Append(" select UTILS.VUNAME,CASE WHEN BENEFUSRCREA.VUNAME IS NULL THEN 0 ELSE 1 END AS ACC,UTILS.NOM_UTIL,UTILS.PRENOM_UTIL from UTILS LEFT OUTER JOIN BENEFUSRCREA ON BENEFUSRCREA.VUNAME = UTILS.VUNAME AND BENEFUSRCREA.VPNAME = '")
            l_strSQLQuery.Append(Entity_Name)
            l_strSQLQuery.Append("' where ")
            l_strSQLQuery.Append(" UTILS.VPNAME = '")
            l_strSQLQuery.Append(Entity_Name)
            l_strSQLQuery.Append("'")

            l_strResXml.Append("<values>")
            l_strResXml.Append("<nb_ref><![CDATA[")
            l_strResXml.Append(p_strNbRef)
            l_strResXml.Append("]]></nb_ref>")
            l_strResXml.Append("<nb_ref_rmv><![CDATA[")
            l_strResXml.Append(p_strNbRefRmv)
            l_strResXml.Append("]]></nb_ref_rmv>")
            l_strResXml.Append("<nb_ref_all><![CDATA[")
            l_strResXml.Append(p_NbRefAll.Trim)
            l_strResXml.Append("]]></nb_ref_all>")
            l_strResXml.Append("<nb_ref_rq><![CDATA[")

            l_strTempNomenclature.Append(" select UTILS.VUNAME from UTILS LEFT OUTER JOIN BENEFUSRCREA ON BENEFUSRCREA.VUNAME = UTILS.VUNAME AND BENEFUSRCREA.VPNAME = '")
            l_strTempNomenclature.Append(Entity_Name)
            l_strTempNomenclature.Append("' where ")
            l_strTempNomenclature.Append(" UTILS.VPNAME = '")
            l_strTempNomenclature.Append(Entity_Name)
            l_strTempNomenclature.Append("'")
            l_strResXml.Append(TxtToBase64(l_strTempNomenclature.ToString()))

            l_strResXml.Append("]]></nb_ref_rq>")
            l_strResXml.Append("</values>")
            l_strResXml.Append(GetPagination(p_strCurrentPage, p_strPageSize, l_strSQLWhere.ToString(), l_oCmd, ""))
            l_oCmd.CommandText = l_strSQLQuery.ToString()
            l_strSQLQuery.Remove(0, l_strSQLQuery.Length)
            l_oRs = l_oCmd.Execute()
            If Not l_oRs.EOF Then
                If Not String.IsNullOrEmpty(p_strCurrentPage) Then
                    l_oRs.Move((CInt(p_strCurrentPage) - 1) * CInt(p_strPageSize))
                    l_arrValues = l_oRs.GetRows(CInt(p_strPageSize))
                Else
                    l_arrValues = l_oRs.GetRows(CInt(p_strPageSize))
                End If
                l_oRs.Close()
                l_oRs = Nothing
                l_strResXml.Append("<usr>")
                For l_iIdx = 0 To l_arrValues.GetLength(1) - 1
                    l_strResXml.Append("<row a=""")
                    l_strResXml.Append(l_arrValues.GetValue(1, l_iIdx))
                    l_strResXml.Append(""">")
                    l_strResXml.Append("<id>")
                    l_strResXml.Append(GetStrToId(l_arrValues.GetValue(0, l_iIdx).ToString))
                    l_strResXml.Append("</id>")
                    l_strResXml.Append("<desc><![CDATA[")
                    l_strResXml.Append(l_arrValues.GetValue(0, l_iIdx))
                    l_strResXml.Append(" - ")
                    l_strResXml.Append(l_arrValues.GetValue(2, l_iIdx))
                    l_strResXml.Append(" ")
                    l_strResXml.Append(l_arrValues.GetValue(3, l_iIdx))
                    l_strResXml.Append("]]></desc>")
                    l_strResXml.Append("</row>")
                Next
                l_strResXml.Append("</usr>")
            Else
                l_oRs = Nothing
            End If
            l_oCmd = Nothing
            l_oConn.Close()
            l_oConn = Nothing
            l_strSQLWhere = Nothing
            l_strSQLQuery = Nothing
            l_strTempNomenclature = Nothing

            ImplLstUsrCreaBenef = l_strResXml.ToString()

        Catch e As System.Exception
            l_strResXml = Nothing
            l_strSQLWhere = Nothing
            l_strSQLQuery = Nothing
            l_strTempNomenclature = Nothing
            FreeDbContext(l_oRs, l_oCmd, l_oConn, 0)
            If WriteStackTrace Then
                RaiseComException("[18005]" & e.Message)
            Else
                WriteStackTrace = True
                RaiseComException("[18005]" & e.Message & "<!--" & e.StackTrace & "-->")
            End If
        End Try

    End Function

    Public Sub ImplSetBenefUsrAccess(ByRef p_arrValues As REQUESTDATA)

        Dim l_oConn As Connection = New Connection()
        Dim l_oCmd As Command = New Command()
        Dim l_strSQLQuery As New StringBuilder("", 512)
        Dim l_arrBenef As String() = Nothing
        Dim l_strTemp As New StringBuilder("", 3072)
        Dim l_strNbRef As String = ""
        Dim l_strNbRefRmv As String = ""
        Dim l_strNbRefAll As String = ""
        Dim l_strNbRefRq As String = ""
        Dim l_lngTransID As Integer = 0

        Try
            InitCommand(l_oCmd, True)
            l_oConn.CursorLocation = CursorLocationEnum.adUseClient
            l_oConn.Open(Dsn_Fi)
            InitConnection(l_oConn)
            l_oCmd.ActiveConnection = l_oConn
            l_lngTransID = l_oConn.BeginTrans()
            If Not p_arrValues.Item("NB_REF") Is Nothing Then
                l_strNbRef = p_arrValues.Item("NB_REF").ToString
            End If
            If Not p_arrValues.Item("NB_REF_RMV") Is Nothing Then
                l_strNbRefRmv = p_arrValues.Item("NB_REF_RMV").ToString
            End If
            If Not p_arrValues.Item("NB_REF_ALL") Is Nothing Then
                l_strNbRefAll = p_arrValues.Item("NB_REF_ALL").ToString
            End If
            If Not p_arrValues.Item("NB_REF_RQ") Is Nothing Then
                l_strNbRefRq = " select UTILS.VUNAME from UTILS LEFT OUTER JOIN BENEFUSRCREA ON BENEFUSRCREA.VUNAME = UTILS.VUNAME AND BENEFUSRCREA.VPNAME = '" & Entity_Name & "' where  UTILS.VPNAME = '" & Entity_Name & "'"
            End If
            goAsyncMode(l_strNbRefAll, l_strNbRefRq, l_strNbRefRmv, l_strNbRef, l_strTemp, l_arrBenef, l_oCmd, "BENEFUSRCREA", "BENEFUSRCREA.VUNAME", Chr(39), True)
            If String.Compare(l_strNbRefAll, "ALL") = 0 And Not String.IsNullOrEmpty(l_strNbRefRq) Then
                l_strSQLQuery.Append(" DELETE FROM BENEFUSRCREA WHERE BENEFUSRCREA.VUNAME in (")
                l_strSQLQuery.Append(l_strNbRefRq)
                l_strSQLQuery.Append(") ")
                l_strSQLQuery.Append(" AND BENEFUSRCREA.VPNAME = '")
                l_strSQLQuery.Append(Entity_Name)
                l_strSQLQuery.Append("'")
                l_oCmd.CommandText = l_strSQLQuery.ToString()
                l_strSQLQuery.Remove(0, l_strSQLQuery.Length)
                l_oCmd.Execute()
                l_strSQLQuery.Append(" INSERT INTO BENEFUSRCREA (VPNAME,VUNAME) SELECT '")
                l_strSQLQuery.Append(Entity_Name)
                l_strSQLQuery.Append("',UTILS.VUNAME FROM UTILS WHERE UTILS.VUNAME in (")
                l_strSQLQuery.Append(l_strNbRefRq)
                l_strSQLQuery.Append(") ")
                l_strSQLQuery.Append(" AND UTILS.VPNAME = '")
                l_strSQLQuery.Append(Entity_Name)
                l_strSQLQuery.Append("'")
                If l_strTemp.Length <> 0 Then
                    l_strSQLQuery.Append(" and UTILS.VUNAME not in (")
                    l_strSQLQuery.Append(l_strTemp.ToString())
                    l_strSQLQuery.Append(")")
                End If
                l_oCmd.CommandText = l_strSQLQuery.ToString()
                l_oCmd.Execute()
            End If

            l_oConn.CommitTrans()
            l_oCmd = Nothing
            l_oConn.Close()
            l_oConn = Nothing
            l_strSQLQuery = Nothing
            l_strTemp = Nothing

        Catch e As System.Exception
            l_strSQLQuery = Nothing
            l_strTemp = Nothing
            Dim l_oRs As Recordset = Nothing
            FreeDbContext(l_oRs, l_oCmd, l_oConn, l_lngTransID)
            If WriteStackTrace Then
                RaiseComException("[18006]" & e.Message)
            Else
                WriteStackTrace = True
                RaiseComException("[18006]" & e.Message & "<!--" & e.StackTrace & "-->")
            End If
        End Try

    End Sub


    Public Function ImplLstElmntBenef(ByVal p_strElmntName As String, ByVal p_strElmntValStartBy As String, _
                        ByVal p_strCurrentPage As String, ByVal p_strPageSize As String) As String

        Dim l_strResXml As New StringBuilder("", 1024)
        Dim l_strWhere As New StringBuilder("", 256)
        Dim l_strSQLQuery As New StringBuilder("", 256)
        Dim l_strSort As New StringBuilder("", 128)
        Dim l_oConn As Connection = New Connection()
        Dim l_oCmd As Command = New Command()
        Dim l_oRs As Recordset = Nothing
        Dim l_arrValues As Array
        Dim l_iIdx As Integer

        ImplLstElmntBenef = ""

        Try

            p_strElmntValStartBy = p_strElmntValStartBy.Trim()

            If Not System.Text.RegularExpressions.Regex.IsMatch(p_strElmntName, "^[A-Za-z0-9_]+$") Then
                RaiseComException("Invalid element name.")
            End If

            If Not String.IsNullOrEmpty(p_strElmntValStartBy) Then
                l_strSort.Append(" AND BENEF.")
                l_strSort.Append(p_strElmntName)
                l_strSort.Append(" LIKE N'")
                l_strSort.Append(p_strElmntValStartBy.Replace("'", "''"))
                l_strSort.Append("%'")
            End If

            If String.Compare(p_strElmntName, "BENEF_LABEL") = 0 Then
                l_strSort.Append(" AND BENEF.BENEF_LABEL NOT IN (SELECT DTSPAYBENEF.BENEF_LABEL FROM DTSPAYBENEF WHERE DTSPAYBENEF.BENEF_TYPELIST = 2 AND DTSPAYBENEF.VPNAME = '")
                l_strSort.Append(Entity_Name)
                l_strSort.Append("')")
            ElseIf String.Compare(p_strElmntName, "BENEF_RIB") = 0 Then
                l_strSort.Append(" AND BENEF.BENEF_RIB NOT IN (SELECT DTSPAYBENEF.BENEF_RIB FROM DTSPAYBENEF WHERE DTSPAYBENEF.BENEF_TYPELIST = 2 AND DTSPAYBENEF.BENEF_RIB IS NOT NULL AND DTSPAYBENEF.VPNAME = '")
                l_strSort.Append(Entity_Name)
                l_strSort.Append("')")
            End If

            l_strSort.Append(" GROUP BY BENEF.")
            l_strSort.Append(p_strElmntName)

            InitCommand(l_oCmd, True)
            l_oConn.CursorLocation = CursorLocationEnum.adUseClient
            If Dsn_FiType = 1 Then
                l_oConn.IsolationLevel = IsolationLevelEnum.adXactReadUncommitted
            End If
            l_oConn.Open(Dsn_Fi)
            InitConnection(l_oConn)
            l_oCmd.ActiveConnection = l_oConn

            l_strWhere.Append(" SELECT COUNT(*) AS NUMELMNT FROM (SELECT BENEF.")
            l_strWhere.Append(p_strElmntName)
            l_strWhere.Append(" FROM BENEF WHERE BENEF.VPNAME = '")
            l_strWhere.Append(Entity_Name)
            l_strWhere.Append("'")
            l_strWhere.Append(l_strSort.ToString())

            l_strWhere.Append(") TAB")

            l_strSQLQuery.Append(" SELECT BENEF.")
            l_strSQLQuery.Append(p_strElmntName)
            l_strSQLQuery.Append(" FROM BENEF WHERE BENEF.VPNAME = '")
            l_strSQLQuery.Append(Entity_Name)
            l_strSQLQuery.Append("'")
            l_strSQLQuery.Append(l_strSort.ToString())
            l_strSQLQuery.Append(" ORDER BY BENEF.")
            l_strSQLQuery.Append(p_strElmntName)
            l_strSQLQuery.Append(" ASC")

            l_strResXml.Append(GetPagination(p_strCurrentPage, p_strPageSize, l_strWhere.ToString(), l_oCmd, ""))

            l_oCmd.CommandText = l_strSQLQuery.ToString()

            l_strSQLQuery.Remove(0, l_strSQLQuery.Length)

            l_oRs = l_oCmd.Execute()

            If Not l_oRs.EOF Then
                If Not String.IsNullOrEmpty(p_strCurrentPage) Then
                    l_oRs.Move((CInt(p_strCurrentPage) - 1) * CInt(p_strPageSize))
                    l_arrValues = l_oRs.GetRows(CInt(p_strPageSize))
                Else
                    l_arrValues = l_oRs.GetRows(CInt(p_strPageSize))
                End If
                l_oRs.Close()
                l_oRs = Nothing

                l_strResXml.Append("<usr>")
                For l_iIdx = 0 To l_arrValues.GetLength(1) - 1

                    l_strResXml.Append("<row>")
                    l_strResXml.Append("<desc><![CDATA[")
                    l_strResXml.Append(l_arrValues.GetValue(0, l_iIdx))
                    l_strResXml.Append("]]></desc>")
                    l_strResXml.Append("</row>")
                Next
                l_strResXml.Append("</usr>")
            Else
                l_oRs = Nothing
            End If

            l_oCmd = Nothing

            l_oConn.Close()
            l_oConn = Nothing
            l_strWhere = Nothing
            l_strSQLQuery = Nothing

            ImplLstElmntBenef = l_strResXml.ToString()
        Catch e As System.Exception
            FreeDbContext(Nothing, l_oCmd, l_oConn, 0)
            If WriteStackTrace Then
                RaiseComException("[18006]" & e.Message)
            Else
                WriteStackTrace = True
                RaiseComException("[18006]" & e.Message & "<!--" & e.StackTrace & "-->")
            End If
        Finally
            l_strWhere = Nothing
            l_strSQLQuery = Nothing
            l_strSort = Nothing
            l_strResXml = Nothing
        End Try

    End Function

    '##ModelId=56BCF2A802AB
    Public Function ImplLstBenefExclu(ByVal p_strCurrentPage As String, ByVal p_strPageSize As String, ByVal p_strWhere As String) As String

        Dim l_strResXml As New StringBuilder("", 1024)
        Dim l_strTmp As New StringBuilder("", 256)
        Dim l_strTmpColumns As New StringBuilder("", 256)
        Dim l_oConn As Connection = New Connection()
        Dim l_oCmd As Command = New Command()
        Dim l_oRs As Recordset = Nothing
        Dim l_arrValues As Array
        Dim l_iIdx As Integer

        ImplLstBenefExclu = ""

        Try

            InitCommand(l_oCmd, True)
            l_oConn.CursorLocation = CursorLocationEnum.adUseClient
            If Dsn_FiType = 1 Then
                l_oConn.IsolationLevel = IsolationLevelEnum.adXactReadUncommitted
            End If
            l_oConn.Open(Dsn_Fi)
            InitConnection(l_oConn)
            l_oCmd.ActiveConnection = l_oConn

            l_strTmp.Append(" SELECT COUNT(*) AS NUMELMNT FROM BENEF WHERE BENEF.VPNAME = '")
            l_strTmp.Append(Entity_Name)
            l_strTmp.Append("'")
            l_strTmp.Append(p_strWhere.ToString())

            l_strTmpColumns.Append(" select distinct BENEF.BENEF_NAME,BENEF.BENEF_LABEL,BENEF.BENEF_RIB from BENEF WHERE BENEF.VPNAME = '")
            l_strTmpColumns.Append(Entity_Name)
            l_strTmpColumns.Append("'")
            l_strTmpColumns.Append(p_strWhere.ToString())

            l_strResXml.Append(GetPagination(p_strCurrentPage, p_strPageSize, l_strTmp.ToString(), l_oCmd, ""))

            l_oCmd.CommandText = l_strTmpColumns.ToString()

            l_strTmpColumns.Remove(0, l_strTmpColumns.Length)

            l_oRs = l_oCmd.Execute()

            If Not l_oRs.EOF Then

                If Not String.IsNullOrEmpty(p_strCurrentPage) Then
                    l_oRs.Move((CInt(p_strCurrentPage) - 1) * CInt(p_strPageSize))
                    l_arrValues = l_oRs.GetRows(CInt(p_strPageSize))
                Else
                    l_arrValues = l_oRs.GetRows(CInt(p_strPageSize))
                End If
                l_oRs.Close()
                l_oRs = Nothing

                l_strResXml.Append("<benef>")

                For l_iIdx = 0 To l_arrValues.GetLength(1) - 1
                    l_strResXml.Append("<row>")
                    l_strResXml.Append("<id>")
                    l_strResXml.Append(l_arrValues.GetValue(0, l_iIdx).ToString)
                    l_strResXml.Append("</id>")
                    l_strResXml.Append("<desc><![CDATA[")
                    l_strResXml.Append(l_arrValues.GetValue(1, l_iIdx).ToString)
                    l_strResXml.Append("]]></desc>")
                    l_strResXml.Append("<rib><![CDATA[")
                    l_strResXml.Append(l_arrValues.GetValue(2, l_iIdx).ToString)
                    l_strResXml.Append("]]></rib>")
                    l_strResXml.Append("</row>")
                Next

                l_strResXml.Append("</benef>")
            Else
                l_oRs = Nothing
            End If

            l_oCmd = Nothing
            l_oConn.Close()
            l_oConn = Nothing
            ImplLstBenefExclu = l_strResXml.ToString()

        Catch e As System.Exception
            FreeDbContext(l_oRs, l_oCmd, l_oConn, 0)
            If WriteStackTrace Then
                RaiseComException("[18007]" & e.Message)
            Else
                WriteStackTrace = True
                RaiseComException("[18007]" & e.Message & "<!--" & e.StackTrace & "-->")
            End If
        Finally
            l_strTmp = Nothing
            l_strTmpColumns = Nothing
            l_strResXml = Nothing
        End Try

    End Function

    Public Function ImplLstBenef(ByVal p_strCurrentPage As String, ByVal p_strPageSize As String, ByVal p_strWhere As String, p_strOrderBy As String) As String

        Dim l_strResXml As New StringBuilder("", 1024)
        Dim l_strPagination As String = ""
        Dim l_strTmp As New StringBuilder("", 256)
        Dim l_strTmpColumns As New StringBuilder("", 256)
        Dim l_oConn As Connection = New Connection()
        Dim l_oCmd As Command = New Command()
        Dim l_oRs As Recordset = Nothing
        Dim l_lngCurrentPage As Long = 0
        Dim l_lngPageSize As Long = 0
        Dim l_strXmlCleaned As String = ""

        ImplLstBenef = ""

        Try

            InitCommand(l_oCmd, True)
            l_oConn.CursorLocation = CursorLocationEnum.adUseClient
            If Dsn_FiType = 1 Then
                l_oConn.IsolationLevel = IsolationLevelEnum.adXactReadUncommitted
            End If
            l_oConn.Open(Dsn_Fi)
            InitConnection(l_oConn)
            l_oCmd.ActiveConnection = l_oConn

            'Requete de recuperation du nombre d'elements
            l_strTmp.Append(" SELECT COUNT(*) AS NUMELMNT FROM DTSPAYBENEF ")
            l_strTmp.Append(p_strWhere.ToString())

            l_lngCurrentPage = CLng(p_strCurrentPage)
            l_lngPageSize = CLng(p_strPageSize)

            'Requete de recuperation des beneficiaires en pagination
            l_strTmpColumns.Append(" SELECT * FROM (SELECT DTSPAYBENEF.BENEF_NAME,DTSPAYBENEF.BENEF_LABEL," &
                "DTSPAYBENEF.BENEF_BODYTYPE,DTSPAYBENEF.BENEF_COUNTRY,DTSPAYBENEF.BENEF_BANK_COUNTRY," &
                "DTSPAYBENEF.BENEF_BIC_CODE,DTSPAYBENEF.BENEF_RIB_TYPE,DTSPAYBENEF.BENEF_RIB,DTSPAYBENEF.VPNAME, " &
                "DTSPAYBENEF.VALIDTIERS, DTSPAYBENEF.SOURCE, DTSPAYBENEF.BENEF_TYPELIST, DTSPAYBENEF.BENEF_TYPELISTDATE, " &
                "DTSPAYBENEF.STATUS_FULLVUNAME AS LASTACTIONUSER, ROW_NUMBER() OVER (order by ")

            l_strTmpColumns.Append(If(String.IsNullOrWhiteSpace(p_strOrderBy), "DTSPAYBENEF.BENEF_LABEL ASC", p_strOrderBy))

            l_strTmpColumns.Append(") SQLROWNUM FROM DTSPAYBENEF ")
            l_strTmpColumns.Append(p_strWhere.ToString())
            l_strTmpColumns.Append(") TABROWNUM WHERE TABROWNUM.SQLROWNUM BETWEEN ")
            l_strTmpColumns.Append((l_lngCurrentPage - 1) * l_lngPageSize + 1)
            l_strTmpColumns.Append(" AND ")
            l_strTmpColumns.Append(l_lngCurrentPage * l_lngPageSize)

            l_strResXml.Append("{")
            l_strPagination = GetPagination(p_strCurrentPage, p_strPageSize, l_strTmp.ToString(), l_oCmd, "")
            l_strXmlCleaned = ConvertXmlToJson(l_strPagination)
            l_strResXml.Append(l_strXmlCleaned.Substring(1, l_strXmlCleaned.Length - 2))

            l_oCmd.CommandText = l_strTmpColumns.ToString()
            l_strTmpColumns.Remove(0, l_strTmpColumns.Length)
            l_oRs = l_oCmd.Execute()
            l_strResXml.Append(",""beneflist"":[")
            If Not l_oRs.EOF Then
                While Not l_oRs.EOF
                    l_strResXml.Append("{") 'start of row in array
                    DbDataBindingJSON(l_strResXml, l_oRs, False, False, True)
                    l_strResXml.Append("}") 'end of row in array
                    l_oRs.MoveNext()
                    If Not l_oRs.EOF Then
                        l_strResXml.Append(",")
                    End If
                End While
            End If
            l_strResXml.Append("]}")
            l_oRs.Close()
            l_oRs = Nothing
            l_oCmd = Nothing
            l_oConn.Close()
            l_oConn = Nothing
            Return l_strResXml.ToString()

        Catch e As System.Exception

            FreeDbContext(l_oRs, l_oCmd, l_oConn, 0)
            If WriteStackTrace Then
                RaiseComException("[18007]" & e.Message)
            Else
                WriteStackTrace = True
                RaiseComException("[18007]" & e.Message & "<!--" & e.StackTrace & "-->")
            End If
        Finally
            l_strTmp = Nothing
            l_strTmpColumns = Nothing
            l_strResXml = Nothing
        End Try

    End Function

    '##ModelId=56BCF2A803C8
    Public Sub ImplCreateBenef(ByVal p_strXml As String, ByRef p_iNbOfCrea As Integer, ByRef p_iNbOfMod As Integer, ByRef p_iNbOfRej As Integer, ByVal p_blnFourEyes As Boolean)

        Try

            m_ManageBenef(p_strXml, p_iNbOfCrea, p_iNbOfMod, p_iNbOfRej, p_blnFourEyes, "CREA")
            If p_iNbOfCrea = 0 And p_iNbOfMod = 1 Then
                RaiseComException("Third party already exist.")
            End If

        Catch e As System.Exception
            If WriteStackTrace Then
                RaiseComException("[18011]" & e.Message)
            Else
                WriteStackTrace = True
                RaiseComException("[18011]" & e.Message & "<!--" & e.StackTrace & "-->")
            End If
        End Try

    End Sub

    '##ModelId=56BCF2A803C7
    Public Sub ImplUpdateBenef(ByVal p_strXml As String, ByRef p_iNbOfCrea As Integer, ByRef p_iNbOfMod As Integer, ByRef p_iNbOfRej As Integer, ByVal p_blnFourEyes As Boolean)

        Try

            m_ManageBenef(p_strXml, p_iNbOfCrea, p_iNbOfMod, p_iNbOfRej, p_blnFourEyes, "MOD")
            If p_iNbOfCrea = 1 And p_iNbOfMod = 0 Then
                RaiseComException("Third party does not exist.")
            End If

        Catch e As System.Exception
            If WriteStackTrace Then
                RaiseComException("[18012]" & e.Message)
            Else
                WriteStackTrace = True
                RaiseComException("[18012]" & e.Message & "<!--" & e.StackTrace & "-->")
            End If
        End Try

    End Sub

    '##ModelId=56BCF2A803A2
    Public Sub ImplDeleteBenef(ByVal p_strXml As String, p_blnFourEyes As Boolean)

        Dim l_oConn As Connection = New Connection()
        Dim l_oCmd As Command = New Command()
        Dim l_strTemp As New StringBuilder("", 8192)
        Dim l_xmlInput As xpath.XPathNodeIterator = Nothing
        Dim l_iTransID As Integer = 0
        Dim l_iIdx As Integer = 0
        Dim l_oStreamRef As MemoryStream = Nothing
        Dim l_utf8encode As System.Text.UTF8Encoding = New System.Text.UTF8Encoding()

        Try

            InitCommand(l_oCmd, True)
            l_oConn.CursorLocation = CursorLocationEnum.adUseClient
            l_oConn.Open(Dsn_Fi)
            InitConnection(l_oConn)
            l_oCmd.ActiveConnection = l_oConn

            l_iTransID = l_oConn.BeginTrans()

            l_oStreamRef = New MemoryStream(l_utf8encode.GetBytes(p_strXml), True)

            Dim l_oXmlDoc As xpath.XPathDocument = New xpath.XPathDocument(l_oStreamRef)
            l_xmlInput = l_oXmlDoc.CreateNavigator().Select("/identitieslist/identity")

            While l_xmlInput.MoveNext
                'Verification de la matrice 4 yeux
                If p_blnFourEyes AndAlso Not m_IsFourEyesOk(l_oCmd, l_xmlInput.Current.SelectSingleNode("code").Value, l_xmlInput.Current.SelectSingleNode("product").Value, "0,3,4,5") Then
                    RaiseComException(_4EYES_ERROR_MSG_)
                End If

                l_oCmd.CommandText = "DELETE FROM DTSPAYBENEF WHERE BENEF_NAME = ? AND VPNAME = ?"

                l_oCmd.Parameters.Append(l_oCmd.CreateParameter("BENEF_NAME", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 35, l_xmlInput.Current.SelectSingleNode("code").Value))
                l_oCmd.Parameters.Append(l_oCmd.CreateParameter("VPNAME", DataTypeEnum.adWChar, ParameterDirectionEnum.adParamInput, 128, l_xmlInput.Current.SelectSingleNode("product").Value))
                l_oCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)
                For l_iIdx = l_oCmd.Parameters.Count - 1 To 0 Step -1
                    l_oCmd.Parameters.Delete(l_iIdx)
                Next
            End While

            l_oConn.CommitTrans()

            l_oCmd = Nothing
            l_oConn.Close()
            l_oConn = Nothing

        Catch e As System.Exception
            Dim l_oRs As Recordset = Nothing
            FreeDbContext(l_oRs, l_oCmd, l_oConn, l_iTransID)
            If WriteStackTrace Then
                RaiseComException("[18009]" & e.Message)
            Else
                WriteStackTrace = True
                RaiseComException("[18009]" & e.Message & "<!--" & e.StackTrace & "-->")
            End If
        Finally
            l_xmlInput = Nothing

            If l_oStreamRef IsNot Nothing Then
                l_oStreamRef.Dispose()
            End If
            l_oStreamRef = Nothing
        End Try

    End Sub

    Public Function ImplAllInfoBenef(ByVal p_strBenefCode As String) As String

        Dim l_oConn As Connection = New Connection()
        Dim l_oCmd As Command = New Command()
        Dim l_oRs As Recordset = Nothing
        Dim l_oSQL As New StringBuilder("", 256)

        ImplAllInfoBenef = ""

        Try

            InitCommand(l_oCmd, True)
            l_oConn.CursorLocation = CursorLocationEnum.adUseClient
            l_oConn.Open(Dsn_Fi)
            InitConnection(l_oConn)
            l_oCmd.ActiveConnection = l_oConn


            l_oCmd.CommandText = "SELECT * FROM DTSPAYBENEF WHERE BENEF_NAME = ? AND VPNAME = ?"

            l_oCmd.Parameters.Append(l_oCmd.CreateParameter("BENEF_NAME", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 35, p_strBenefCode))
            l_oCmd.Parameters.Append(l_oCmd.CreateParameter("VPNAME", DataTypeEnum.adWChar, ParameterDirectionEnum.adParamInput, 128, Entity_Name))

            l_oRs = l_oCmd.Execute()

            l_oSQL.Append("{""benefinfo"":{")

            If Not l_oRs.EOF Then
                DbDataBindingJSON(l_oSQL, l_oRs, False, False, False)
            End If

            l_oCmd.Parameters.Delete("BENEF_NAME")
            l_oCmd.Parameters.Delete("VPNAME")

            l_oRs.Close()
            l_oRs = Nothing

            l_oCmd.CommandText = "SELECT BENEF_BANK_NAME,BENEF_BANK_COUNTRY,BENEF_BANK_BIC,BENEF_RIB_TYPE,BENEF_IBAN_COUNTRY,BENEF_RIB FROM DTSPAYBENEFCPTE WHERE BENEF_NAME = ? AND VPNAME = ?"

            l_oCmd.Parameters.Append(l_oCmd.CreateParameter("BENEF_NAME", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 35, p_strBenefCode))
            l_oCmd.Parameters.Append(l_oCmd.CreateParameter("VPNAME", DataTypeEnum.adWChar, ParameterDirectionEnum.adParamInput, 128, Entity_Name))

            l_oRs = l_oCmd.Execute()

            l_oSQL.Append(",""accounts"":[")


            If Not l_oRs.EOF Then
                While Not l_oRs.EOF
                    l_oSQL.Append("{")     'start of row in array
                    DbDataBindingJSON(l_oSQL, l_oRs, False, False, False)
                    l_oSQL.Append("}")     'end of row in array
                    l_oRs.MoveNext()
                    If Not l_oRs.EOF Then
                        l_oSQL.Append(",")
                    End If
                End While
            End If

            l_oCmd.Parameters.Delete("BENEF_NAME")
            l_oCmd.Parameters.Delete("VPNAME")

            l_oRs.Close()
            l_oRs = Nothing
            l_oSQL.Append("]}}")


            l_oCmd = Nothing
            l_oConn.Close()
            l_oConn = Nothing
            Return l_oSQL.ToString()

        Catch e As System.Exception
            FreeDbContext(l_oRs, l_oCmd, l_oConn, 0)
            If WriteStackTrace Then
                RaiseComException("[18010]" & e.Message)
            Else
                WriteStackTrace = True
                RaiseComException("[18010]" & e.Message & "<!--" & e.StackTrace & "-->")
            End If
        Finally
            l_oSQL = Nothing
        End Try

    End Function

    '##ModelId=56BCF2A803AB
    Private Sub m_ManageBenef(ByVal p_strXml As String, ByRef p_iNbOfCrea As Integer, ByRef p_iNbOfMod As Integer, ByRef p_iNbOfRej As Integer, ByVal p_blnFourEyes As Boolean, Optional ByVal p_strAction As String = "CREA")

        Dim l_strSQLQuery As New StringBuilder("", 256)
        Dim l_oConn As Connection = New Connection()
        Dim l_oCmd As Command = New Command()
        Dim l_oImplIMP As New ZALDALIN.ImplIMP
        Dim l_strTemp As New StringBuilder("", 8192)
        Dim l_xmlInput As xpath.XPathNavigator = Nothing
        Dim l_iIdx As Integer
        Dim l_lngUniquePoolId As Integer = 0
        Dim l_blnReject As Boolean
        Dim l_arrBenefDict As New Hashtable(50)
        Dim l_arrBenefAttributes As New Hashtable(50)
        Dim l_iTransID As Integer = 0
        Dim l_oStreamRef As MemoryStream = Nothing
        Dim l_utf8encode As System.Text.UTF8Encoding = New System.Text.UTF8Encoding()

        Try

            InitCommand(l_oCmd, True)
            l_oConn.CursorLocation = CursorLocationEnum.adUseClient
            l_oConn.Open(Dsn_Fi)
            InitConnection(l_oConn)

            l_oCmd.ActiveConnection = l_oConn

            l_iTransID = l_oConn.BeginTrans()

            If String.Compare(p_strAction, "IMP") <> 0 Then
                'Compteurs
                p_iNbOfCrea = 0
                p_iNbOfMod = 0
                p_iNbOfRej = 0
            End If

            l_blnReject = False
            l_iIdx = 0

            l_oStreamRef = New MemoryStream(l_utf8encode.GetBytes(p_strXml), True)

            Dim l_oXmlDoc As xpath.XPathDocument = New xpath.XPathDocument(l_oStreamRef)
            l_xmlInput = l_oXmlDoc.CreateNavigator()

            l_oImplIMP.Dsn_FiType = Dsn_FiType
            l_oImplIMP.Dsn_Fi = Dsn_Fi

            l_oImplIMP.Entity_Name = Entity_Name
            l_oImplIMP.User_Name = User_Name
            l_oImplIMP.FullUser_Name = FullUser_Name

            'Cas de la modification d'un bénéficiaire
            If String.Compare(p_strAction, "MOD") = 0 OrElse String.Compare(p_strAction, "IMP") = 0 Then
                l_oImplIMP.SetUpdateBenefFromWhiteList = 1
            End If

            'Creation ou update du beneficiaire dans Dynamic Tiers
            l_oImplIMP.SetIsAskedBenefModeGest = 0
            l_oImplIMP.GetBenefValue(l_arrBenefDict, l_xmlInput, l_arrBenefAttributes)

            'Verification de la matrice 4 yeux
            If p_blnFourEyes Then

                If String.Compare(p_strAction, "MOD") = 0 OrElse String.Compare(p_strAction, "IMP") = 0 Then
                    If Not m_IsFourEyesOk(l_oCmd, l_arrBenefDict("BENEF_NAME").ToString, Entity_Name, "0,3,4,5") Then
                        RaiseComException(_4EYES_ERROR_MSG_)
                    End If
                End If

            End If

            l_arrBenefDict("SOURCE") = If(String.Compare(p_strAction, "IMP") = 0, "1", "0")
            l_oImplIMP.RecordBenef(l_oCmd, Nothing, l_blnReject, 1, 0, l_arrBenefDict, l_arrBenefAttributes, l_iIdx, p_iNbOfCrea, p_iNbOfRej, p_iNbOfMod, l_lngUniquePoolId)

            If ((p_strAction = "CREA") And ((p_iNbOfCrea = 0) And (p_iNbOfMod = 1))) Or ((p_strAction = "MOD") And ((p_iNbOfCrea = 1) And (p_iNbOfMod = 0))) Then
                l_oConn.RollbackTrans()
            Else
                l_oConn.CommitTrans()
            End If

            l_oCmd = Nothing
            l_oConn.Close()
            l_oConn = Nothing

        Catch e As System.Exception
            Dim l_oRs As Recordset = Nothing
            FreeDbContext(l_oRs, l_oCmd, l_oConn, l_iTransID)
            If WriteStackTrace Then
                RaiseComException("[18008]" & e.Message)
            Else
                WriteStackTrace = True
                RaiseComException("[18008]" & e.Message & "<!--" & e.StackTrace & "-->")
            End If
        Finally
            l_oImplIMP = Nothing
            If l_oStreamRef IsNot Nothing Then
                l_oStreamRef.Dispose()
            End If
            l_oStreamRef = Nothing
            l_xmlInput = Nothing
        End Try

    End Sub

    Public Sub ImplMoveListBenef(ByVal p_strXml As String, ByVal p_strTypeList As String, p_blnFourEyes As Boolean)

        Dim l_oConn As Connection = New Connection()
        Dim l_oCmd As Command = New Command()
        Dim l_strTemp As New StringBuilder("", 8192)
        Dim l_xmlInput As xpath.XPathNodeIterator = Nothing
        Dim l_iTransID As Integer = 0
        Dim l_iIdx As Integer = 0
        Dim l_oStreamRef As MemoryStream = Nothing
        Dim l_utf8encode As System.Text.UTF8Encoding = New System.Text.UTF8Encoding()

        Try

            InitCommand(l_oCmd, True)
            l_oConn.CursorLocation = CursorLocationEnum.adUseClient
            l_oConn.Open(Dsn_Fi)
            InitConnection(l_oConn)

            l_oCmd.ActiveConnection = l_oConn

            l_iTransID = l_oConn.BeginTrans()

            l_oStreamRef = New MemoryStream(l_utf8encode.GetBytes(p_strXml), True)

            Dim l_oXmlDoc As xpath.XPathDocument = New xpath.XPathDocument(l_oStreamRef)
            l_xmlInput = l_oXmlDoc.CreateNavigator().Select("/identitieslist/identity")

            While l_xmlInput.MoveNext
                'Verification de la matrice 4 yeux
                If p_blnFourEyes AndAlso Not m_IsFourEyesOk(l_oCmd, l_xmlInput.Current.SelectSingleNode("code").Value, l_xmlInput.Current.SelectSingleNode("product").Value, "0,3,4,5") Then
                    RaiseComException(_4EYES_ERROR_MSG_)
                End If

                l_oCmd.CommandText = "UPDATE DTSPAYBENEF SET BENEF_TYPELIST = ?, BENEF_TYPELISTDATE = {fn now()}, STATUS_ACTION = 3, STATUS_VUNAME = ?, STATUS_FULLVUNAME = ? WHERE BENEF_NAME = ? AND VPNAME = ?"

                l_oCmd.Parameters.Append(l_oCmd.CreateParameter("BENEF_TYPELIST", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 50, p_strTypeList))
                l_oCmd.Parameters.Append(l_oCmd.CreateParameter("STATUS_VUNAME", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 8, User_Name))
                l_oCmd.Parameters.Append(l_oCmd.CreateParameter("STATUS_FULLVUNAME", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 128, FullUser_Name))
                l_oCmd.Parameters.Append(l_oCmd.CreateParameter("BENEF_NAME", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 35, l_xmlInput.Current.SelectSingleNode("code").Value))
                l_oCmd.Parameters.Append(l_oCmd.CreateParameter("VPNAME", DataTypeEnum.adWChar, ParameterDirectionEnum.adParamInput, 128, l_xmlInput.Current.SelectSingleNode("product").Value))

                l_oCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)

                For l_iIdx = l_oCmd.Parameters.Count - 1 To 0 Step -1
                    l_oCmd.Parameters.Delete(l_iIdx)
                Next
            End While

            l_oConn.CommitTrans()

            l_oCmd = Nothing
            l_oConn.Close()
            l_oConn = Nothing

        Catch e As System.Exception
            Dim l_oRs As Recordset = Nothing
            FreeDbContext(l_oRs, l_oCmd, l_oConn, l_iTransID)
            If WriteStackTrace Then
                RaiseComException("[18015]" & e.Message)
            Else
                WriteStackTrace = True
                RaiseComException("[18015]" & e.Message & "<!--" & e.StackTrace & "-->")
            End If
        Finally
            l_xmlInput = Nothing

            If l_oStreamRef IsNot Nothing Then
                l_oStreamRef.Dispose()
            End If
            l_oStreamRef = Nothing
        End Try
    End Sub

    '##ModelId=56BCF2A803A3
    Public Sub ImplDeleteBenef(ByVal p_strBenefCode As String)

        Dim l_oConn As Connection = New Connection()
        Dim l_oCmd As Command = New Command()

        Try

            InitCommand(l_oCmd, True)
            l_oConn.CursorLocation = CursorLocationEnum.adUseClient
            l_oConn.Open(Dsn_Fi)
            InitConnection(l_oConn)
            l_oCmd.ActiveConnection = l_oConn

            l_oCmd.CommandText = "DELETE FROM DTSPAYBENEF WHERE BENEF_NAME = ? AND VPNAME = ?"

            l_oCmd.Parameters.Append(l_oCmd.CreateParameter("BENEF_NAME", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 35, p_strBenefCode))
            l_oCmd.Parameters.Append(l_oCmd.CreateParameter("VPNAME", DataTypeEnum.adWChar, ParameterDirectionEnum.adParamInput, 128, Entity_Name))
            l_oCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)
            l_oCmd = Nothing
            l_oConn.Close()
            l_oConn = Nothing

        Catch e As System.Exception
            Dim l_oRs As Recordset = Nothing
            FreeDbContext(l_oRs, l_oCmd, l_oConn, 0)
            If WriteStackTrace Then
                RaiseComException("[18016]" & e.Message)
            Else
                WriteStackTrace = True
                RaiseComException("[18016]" & e.Message & "<!--" & e.StackTrace & "-->")
            End If
        End Try

    End Sub

    '##ModelId=56BCF2A803A4
    Private Function m_IsFourEyesOk(ByRef p_oCmd As Command, ByVal p_strCode As String, ByVal p_strOrigin As String, ByVal p_strAction As String) As Boolean

        Dim l_strSQLQuery As New StringBuilder("", 256)
        Dim l_oRs As Recordset = Nothing

        m_IsFourEyesOk = False


        Try

            l_strSQLQuery.Append("SELECT COUNT(*) AS CNT FROM DTSPAYBENEF WHERE STATUS_ACTION in (" & p_strAction & ") AND STATUS_FULLVUNAME = ? AND BENEF_NAME = ? AND VPNAME = ?")
            p_oCmd.CommandText = l_strSQLQuery.ToString()
            p_oCmd.Parameters.Append(p_oCmd.CreateParameter("STATUS_FULLVUNAME", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 128, FullUser_Name))
            p_oCmd.Parameters.Append(p_oCmd.CreateParameter("BENEF_NAME", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 35, p_strCode))
            p_oCmd.Parameters.Append(p_oCmd.CreateParameter("VPNAME", DataTypeEnum.adWChar, ParameterDirectionEnum.adParamInput, 128, p_strOrigin))
            l_oRs = p_oCmd.Execute()
            p_oCmd.Parameters.Delete("STATUS_FULLVUNAME")
            p_oCmd.Parameters.Delete("BENEF_NAME")
            p_oCmd.Parameters.Delete("VPNAME")

            If Not l_oRs.EOF Then
                If CInt(l_oRs.Fields("CNT").Value) = 0 Then
                    m_IsFourEyesOk = True
                End If
            End If

            l_oRs.Close()
            l_oRs = Nothing

        Catch e As System.Exception
            FreeDbContext(l_oRs, Nothing, Nothing, 0)
            If WriteStackTrace Then
                RaiseComException("[18010]" & e.Message)
            Else
                WriteStackTrace = True
                RaiseComException("[18010]" & e.Message & "<!--" & e.StackTrace & "-->")
            End If
        Finally
            l_strSQLQuery = Nothing
        End Try

    End Function

    '##ModelId=56BCF2A803AE
    Public Sub ImplImportBenef(ByRef p_iNbOfCrea As Integer, ByRef p_iNbOfMod As Integer, ByRef p_iNbOfRej As Integer, ByVal p_strXmlFile As String, ByVal p_blnFourEyes As Boolean)

        Dim l_strXmlBuffer As New StringBuilder("", 8192)
        Dim l_oChkXml As Object = Nothing
        Dim l_arrBenefDict As New Hashtable(50)
        Dim l_arrBenefAttributes As New Hashtable(50)
        Dim l_oXmlFile As ZALDALIN.SERVEROBRLib.FastXmlFile
        Dim l_oStreamRef As MemoryStream
        Dim l_utf8encode As System.Text.UTF8Encoding = New System.Text.UTF8Encoding()

        Try

            l_oXmlFile = New ZALDALIN.SERVEROBRLib.FastXmlFile
            l_oXmlFile.SetDoc(p_strXmlFile)

            l_oChkXml = l_oXmlFile.FirstXMLValue("beneficiary")

            p_iNbOfCrea = 0
            p_iNbOfMod = 0
            p_iNbOfRej = 0

            'parcours de la liste des valeurs
            l_oXmlFile.XMLHeader().ToString()

            While Not String.IsNullOrEmpty(l_oChkXml.ToString())
                l_strXmlBuffer.Append("<?xml version=""1.0"" encoding=""UTF-8""?>")
                l_strXmlBuffer.Append("<beneficiary_list>")
                l_strXmlBuffer.Append(l_oChkXml.ToString())
                l_strXmlBuffer.Append("</beneficiary_list>")

                l_oStreamRef = New MemoryStream(l_utf8encode.GetBytes(l_strXmlBuffer.ToString()), True)

                Dim l_oXmlDoc As xpath.XPathDocument = New xpath.XPathDocument(l_oStreamRef)
                Dim l_xmlInput As xpath.XPathNavigator = l_oXmlDoc.CreateNavigator()

                m_ManageBenef(l_strXmlBuffer.ToString(), p_iNbOfCrea, p_iNbOfMod, p_iNbOfRej, p_blnFourEyes, "IMP")

                l_strXmlBuffer.Remove(0, l_strXmlBuffer.Length)

                l_oChkXml = Nothing

                l_oStreamRef.Dispose()
                l_oStreamRef = Nothing

                l_oChkXml = l_oXmlFile.NextXMLValue()

            End While


        Catch e As System.Exception
            If WriteStackTrace Then
                RaiseComException("[18013]" & e.Message)
            Else
                WriteStackTrace = True
                RaiseComException("[18013]" & e.Message & "<!--" & e.StackTrace & "-->")
            End If
        End Try

    End Sub

End Class
