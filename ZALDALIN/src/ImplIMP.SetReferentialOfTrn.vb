Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports System.IO
Imports System.Text
Imports Scripting
Imports System.Collections

Partial Public Class ImplIMP
    Inherits ZALDALIN.BASE


#Region "RECORD FUNCTIONS"

#Region "RECORD REFERENTIAL"
    '---------------------------------------------------------------------------
    Private Sub m_SetReferential(ByRef p_oHashValue As System.Collections.Hashtable, ByRef p_oHashType As System.Collections.Hashtable, ByVal p_strTypeRef As String, ByRef p_oCmd As ADODB.Command, ByVal p_strVirType As String, ByVal p_lngIdTrsVir As Long)
        '---------------------------------------------------------------------------
        ' But : Enregistrer le partenaire et ses comptes associés
        '
        ' Date : 23/04/2010
        '---------------------------------------------------------------------------

        Dim l_oStrSQL As New System.Text.StringBuilder(128)
        Dim l_oRs As ADODB.Recordset = Nothing
        Dim l_strSQLKeys As New StringBuilder(256)
        Dim l_strSQLValues As New StringBuilder(256)
        Dim l_strStatus As String = "CREATE"

        Try
            If String.Compare(p_strTypeRef, "BANK") = 0 Then

                l_oStrSQL.Append("SELECT COUNT(*) AS CNT FROM DTSPAYPARTIES WHERE VPNAME = ? AND TYPE_PARTENAIRE = 1")
                p_oCmd.CommandText = l_oStrSQL.ToString
                p_oCmd.Parameters.Append(p_oCmd.CreateParameter("VPNAME", ADODB.DataTypeEnum.adWChar, ADODB.ParameterDirectionEnum.adParamInput, 128, p_oHashValue(UCase("VPNAME")).ToString()))

                l_oRs = p_oCmd.Execute()
                l_oStrSQL.Remove(0, l_oStrSQL.Length)
                p_oCmd.Parameters.Delete("VPNAME")

                If CInt(l_oRs.Fields("CNT").Value) > 0 Then
                    l_strStatus = "UPDATE"
                End If

                l_oRs.Close()
                l_oRs = Nothing

                m_CreateSqlRequest(p_oHashValue, p_oHashType, l_strSQLKeys, l_strSQLValues, l_strStatus, ",VPNAME,TYPE_AUTRE_IDENT,ACTIONUSER,EMET_INTERCHANGE,TYPE_PARTENAIRE,NONRESIDENT,IS_CP,AS_TRANSITION,")

                If String.Compare(l_strStatus, "UPDATE") = 0 Then
                    If Not String.IsNullOrWhiteSpace(l_strSQLKeys.ToString) Then
                        l_oStrSQL.Append(" UPDATE DTSPAYPARTIES SET ")
                        l_oStrSQL.Append(l_strSQLKeys.ToString)
                        l_oStrSQL.Append(" WHERE VPNAME = N'")
                        l_oStrSQL.Append(p_oHashValue(UCase("VPNAME")).ToString.Replace("'", "''"))
                        l_oStrSQL.Append("' AND TYPE_PARTENAIRE = 1")
                        p_oCmd.CommandText = l_oStrSQL.ToString
                        p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                    End If
                Else
                    l_oStrSQL.Append(" INSERT INTO DTSPAYPARTIES (")
                    l_oStrSQL.Append(l_strSQLKeys.ToString)
                    l_oStrSQL.Append(") VALUES (")
                    l_oStrSQL.Append(l_strSQLValues)
                    l_oStrSQL.Append(")")
                    p_oCmd.CommandText = l_oStrSQL.ToString
                    p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                End If
            ElseIf (String.Compare(p_strTypeRef, "AGENCEPAYOR") = 0 AndAlso String.Compare(p_strVirType, "prelev") <> 0) OrElse _
                ((String.Compare(p_strTypeRef, "AGENCEPAYEE") = 0 AndAlso (String.Compare(p_strVirType, "vts") = 0 OrElse String.Compare(p_strVirType, "prelev") = 0))) Then

                l_oStrSQL.Append("SELECT COUNT(*) AS CNT FROM DTSPAYPARTIES WHERE VPNAME = ? AND TYPE_PARTENAIRE = 1")
                p_oCmd.CommandText = l_oStrSQL.ToString
                p_oCmd.Parameters.Append(p_oCmd.CreateParameter("VPNAME", ADODB.DataTypeEnum.adWChar, ADODB.ParameterDirectionEnum.adParamInput, 128, p_oHashValue(UCase("LIBBANK")).ToString()))

                l_oRs = p_oCmd.Execute()
                l_oStrSQL.Remove(0, l_oStrSQL.Length)
                p_oCmd.Parameters.Delete("VPNAME")

                If CInt(l_oRs.Fields("CNT").Value) > 0 Then
                    l_strStatus = "UPDATE"
                End If

                l_oRs.Close()
                l_oRs = Nothing

                If String.Compare(l_strStatus, "UPDATE") = 0 Then
                    l_strStatus = "CREATE"
                Else
                    l_oStrSQL.Append("INSERT INTO DTSPAYPARTIES (VPNAME,TYPE_PARTENAIRE,IS_CP,ACTIONUSER,NONRESIDENT,TYPE_AUTRE_IDENT,EMET_INTERCHANGE) VALUES (N'")
                    l_oStrSQL.Append(p_oHashValue(UCase("LIBBANK")).ToString.Replace("'", "''"))
                    l_oStrSQL.Append("',1,0,N'$SYSTEM$',0,0,0)")
                    p_oCmd.CommandText = l_oStrSQL.ToString
                    l_oStrSQL.Remove(0, l_oStrSQL.Length)
                    p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                End If

                l_oStrSQL.Append("SELECT COUNT(*) AS CNT FROM DTSPAYAGENCE WHERE CODEAGENCE = ?")
                p_oCmd.CommandText = l_oStrSQL.ToString
                p_oCmd.Parameters.Append(p_oCmd.CreateParameter("CODEAGENCE", ADODB.DataTypeEnum.adWChar, ADODB.ParameterDirectionEnum.adParamInput, 20, p_oHashValue(UCase("CODEAGENCE")).ToString()))

                l_oRs = p_oCmd.Execute()
                l_oStrSQL.Remove(0, l_oStrSQL.Length)
                p_oCmd.Parameters.Delete("CODEAGENCE")

                If CInt(l_oRs.Fields("CNT").Value) > 0 Then
                    l_strStatus = "UPDATE"
                End If

                l_oRs.Close()
                l_oRs = Nothing

                m_CreateSqlRequest(p_oHashValue, p_oHashType, l_strSQLKeys, l_strSQLValues, l_strStatus, ",CODEAGENCE,VPNAME_ORIGIN,VISIBILITY,IDBIC,LIBBANK,CODEPAYS,")

                If String.Compare(l_strStatus, "UPDATE") = 0 Then
                    If Not String.IsNullOrWhiteSpace(l_strSQLKeys.ToString) Then
                        l_oStrSQL.Append(" UPDATE DTSPAYAGENCE SET ")
                        l_oStrSQL.Append(l_strSQLKeys.ToString)
                        l_oStrSQL.Append(" WHERE CODEAGENCE = N'")
                        l_oStrSQL.Append(p_oHashValue(UCase("CODEAGENCE")).ToString.Replace("'", "''"))
                        l_oStrSQL.Append("'")
                        p_oCmd.CommandText = l_oStrSQL.ToString
                        p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                    End If
                Else
                    l_oStrSQL.Append(" INSERT INTO DTSPAYAGENCE (")
                    l_oStrSQL.Append(l_strSQLKeys.ToString)
                    l_oStrSQL.Append(") VALUES (")
                    l_oStrSQL.Append(l_strSQLValues)
                    l_oStrSQL.Append(")")
                    p_oCmd.CommandText = l_oStrSQL.ToString
                    p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                End If

            ElseIf String.Compare(p_strTypeRef, "ORDERING") = 0 _
                OrElse String.Compare(p_strTypeRef, "PRESENTATION") = 0 _
                OrElse (String.Compare(p_strTypeRef, "PAYOR") = 0 AndAlso String.Compare(p_strVirType, "prelev") <> 0) _
                OrElse (String.Compare(p_strTypeRef, "BENEFICIARY") = 0 AndAlso String.Compare(p_strVirType, "vts") = 0) _
                OrElse ((String.Compare(p_strTypeRef, "PAYEE") = 0 AndAlso (String.Compare(p_strVirType, "vts") = 0 OrElse String.Compare(p_strVirType, "prelev") = 0))) Then

                If String.Compare(p_strTypeRef, "PAYEE") = 0 OrElse String.Compare(p_strTypeRef, "BENEFICIARY") = 0 Then
                    If String.Compare(p_strVirType, "vts") = 0 Then

                        l_oStrSQL.Append("SELECT VPNAME FROM DTSPAYPARTIES WHERE NOM = ? AND TYPE_PARTENAIRE = 2")
                        p_oCmd.CommandText = l_oStrSQL.ToString
                        p_oCmd.Parameters.Append(p_oCmd.CreateParameter("NOM", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 128, p_oHashValue(UCase("NOM")).ToString()))
                        l_oRs = p_oCmd.Execute()
                        l_oStrSQL.Remove(0, l_oStrSQL.Length)
                        p_oCmd.Parameters.Delete("NOM")

                        Dim l_intCnt As Integer = 0
                        Dim l_strPartner As String = ""
                        While Not l_oRs.EOF
                            l_strPartner = l_oRs.Fields("VPNAME").Value.ToString
                            l_intCnt = l_intCnt + 1
                            l_oRs.MoveNext()
                        End While
                        l_oRs.Close()
                        l_oRs = Nothing

                        If l_intCnt = 1 Then
                            p_oHashValue(UCase("VPNAME")) = l_strPartner

                            If String.Compare(p_strTypeRef, "PAYEE") = 0 Then
                                p_oCmd.CommandText = "UPDATE DTSPAYVIR_TMP SET PAYE = N'" & l_strPartner.Replace("'", "''") & "' WHERE IDTRSVIR = " & p_lngIdTrsVir.ToString
                            End If

                            If String.Compare(p_strTypeRef, "BENEFICIARY") = 0 Then
                                p_oCmd.CommandText = "UPDATE DTSPAYVIR_TMP SET BENEF_NAME = N'" & l_strPartner.Replace("'", "''") & "' WHERE IDTRSVIR = " & p_lngIdTrsVir.ToString
                            End If

                            p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                        End If
                    End If
                End If

                l_oStrSQL.Append("SELECT COUNT(*) AS CNT FROM DTSPAYPARTIES WHERE VPNAME = ? AND TYPE_PARTENAIRE = 2")
                p_oCmd.CommandText = l_oStrSQL.ToString
                p_oCmd.Parameters.Append(p_oCmd.CreateParameter("VPNAME", ADODB.DataTypeEnum.adWChar, ADODB.ParameterDirectionEnum.adParamInput, 128, p_oHashValue(UCase("VPNAME")).ToString()))

                l_oRs = p_oCmd.Execute()
                l_oStrSQL.Remove(0, l_oStrSQL.Length)
                p_oCmd.Parameters.Delete("VPNAME")

                If CInt(l_oRs.Fields("CNT").Value) > 0 Then
                    l_strStatus = "UPDATE"
                End If

                l_oRs.Close()
                l_oRs = Nothing

                m_CreateSqlRequest(p_oHashValue, p_oHashType, l_strSQLKeys, l_strSQLValues, l_strStatus, ",VPNAME,TYPE_PARTENAIRE,AS_TRANSITION,IS_CP,ACTIONUSER,EMET_INTERCHANGE,")

                If String.Compare(l_strStatus, "UPDATE") = 0 Then
                    If Not String.IsNullOrWhiteSpace(l_strSQLKeys.ToString) Then
                        l_oStrSQL.Append(" UPDATE DTSPAYPARTIES SET ")
                        l_oStrSQL.Append(l_strSQLKeys.ToString)
                        l_oStrSQL.Append(" WHERE VPNAME = N'")
                        l_oStrSQL.Append(p_oHashValue(UCase("VPNAME")).ToString.Replace("'", "''"))
                        l_oStrSQL.Append("' AND TYPE_PARTENAIRE = 2")
                        p_oCmd.CommandText = l_oStrSQL.ToString
                        p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                    End If
                Else
                    l_oStrSQL.Append(" INSERT INTO DTSPAYPARTIES (")
                    l_oStrSQL.Append(l_strSQLKeys.ToString)
                    l_oStrSQL.Append(") VALUES (")
                    l_oStrSQL.Append(l_strSQLValues)
                    l_oStrSQL.Append(")")
                    p_oCmd.CommandText = l_oStrSQL.ToString
                    p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                End If
            ElseIf (String.Compare(p_strTypeRef, "CPTEPAYOR") = 0 AndAlso String.Compare(p_strVirType, "prelev") <> 0) OrElse
                (String.Compare(p_strTypeRef, "CPTEPAYEE") = 0 AndAlso (String.Compare(p_strVirType, "vts") = 0 OrElse String.Compare(p_strVirType, "prelev") = 0)) Then

                Dim l_strCurrency As String
                If String.Compare(p_strTypeRef, "CPTEPAYEE") = 0 AndAlso String.Compare(p_strVirType, "vts") = 0 Then
                    l_oStrSQL.Append("SELECT VPNAME FROM DTSPAYPARTIES WHERE NOM = ? AND TYPE_PARTENAIRE = 2")
                    p_oCmd.CommandText = l_oStrSQL.ToString
                    p_oCmd.Parameters.Append(p_oCmd.CreateParameter("NOM", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 128, p_oHashValue(UCase("VPNAME")).ToString()))
                    l_oRs = p_oCmd.Execute()
                    l_oStrSQL.Remove(0, l_oStrSQL.Length)
                    p_oCmd.Parameters.Delete("NOM")

                    Dim l_intCnt As Integer = 0
                    Dim l_strPartner As String = ""
                    While Not l_oRs.EOF
                        l_strPartner = l_oRs.Fields("VPNAME").Value.ToString
                        l_intCnt = l_intCnt + 1
                        l_oRs.MoveNext()
                    End While
                    l_oRs.Close()
                    l_oRs = Nothing

                    If l_intCnt = 1 Then
                        p_oHashValue(UCase("VPNAME")) = l_strPartner
                    End If

                End If

                l_strCurrency = ""
                l_oStrSQL.Append("SELECT DEVISE FROM DTSPAYCPTE WHERE COMPTE = ?")
                p_oCmd.CommandText = l_oStrSQL.ToString
                p_oCmd.Parameters.Append(p_oCmd.CreateParameter("COMPTE", ADODB.DataTypeEnum.adWChar, ADODB.ParameterDirectionEnum.adParamInput, 50, p_oHashValue(UCase("COMPTE")).ToString()))

                l_oRs = p_oCmd.Execute()
                l_oStrSQL.Remove(0, l_oStrSQL.Length)
                p_oCmd.Parameters.Delete("COMPTE")

                If Not l_oRs.EOF Then
                    l_strStatus = "UPDATE"
                    l_strCurrency = l_oRs.Fields("DEVISE").Value.ToString()
                End If

                l_oRs.Close()
                l_oRs = Nothing

                m_CreateSqlRequest(p_oHashValue, p_oHashType, l_strSQLKeys, l_strSQLValues, l_strStatus, ",COMPTE,COMPTE_ACTIF,NON_CONTROLE,CPTEFILEECLATE,CPTECOPYBD,AS_TRANSITION_CPTE,ACTIONUSER,NOM_COMPTE,DEVISE,")

                If String.Compare(l_strStatus, "UPDATE") = 0 Then
                    'pour eviter l'erreur en prod
                    If l_strCurrency <> p_oHashValue(UCase("DEVISE")).ToString() Then
                        Dim l_blnToInsert As Boolean = False

                        l_oStrSQL.Append("SELECT COUNT(*) AS CNT FROM DTSPAYCPTE_CURRENCY WHERE COMPTE = ? AND DEVISE = ?")
                        p_oCmd.CommandText = l_oStrSQL.ToString
                        p_oCmd.Parameters.Append(p_oCmd.CreateParameter("COMPTE", ADODB.DataTypeEnum.adWChar, ADODB.ParameterDirectionEnum.adParamInput, 50, p_oHashValue(UCase("COMPTE")).ToString()))
                        p_oCmd.Parameters.Append(p_oCmd.CreateParameter("DEVISE", ADODB.DataTypeEnum.adWChar, ADODB.ParameterDirectionEnum.adParamInput, 3, p_oHashValue(UCase("DEVISE")).ToString()))
                        l_oRs = p_oCmd.Execute()
                        l_oStrSQL.Remove(0, l_oStrSQL.Length)
                        p_oCmd.Parameters.Delete("COMPTE")
                        p_oCmd.Parameters.Delete("DEVISE")

                        If CInt(l_oRs.Fields("CNT").Value) = 0 Then
                            l_blnToInsert = True
                        End If

                        l_oRs.Close()
                        l_oRs = Nothing

                        If l_blnToInsert Then
                            l_oStrSQL.Append("INSERT INTO DTSPAYCPTE_CURRENCY (DEVISE,COMPTE) VALUES (?,?)")
                            p_oCmd.Parameters.Append(p_oCmd.CreateParameter("DEVISE", ADODB.DataTypeEnum.adWChar, ADODB.ParameterDirectionEnum.adParamInput, 3, p_oHashValue(UCase("DEVISE")).ToString()))
                            p_oCmd.Parameters.Append(p_oCmd.CreateParameter("COMPTE", ADODB.DataTypeEnum.adWChar, ADODB.ParameterDirectionEnum.adParamInput, 50, p_oHashValue(UCase("COMPTE")).ToString()))
                            p_oCmd.CommandText = l_oStrSQL.ToString
                            p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                            l_oStrSQL.Remove(0, l_oStrSQL.Length)
                            p_oCmd.Parameters.Delete("COMPTE")
                            p_oCmd.Parameters.Delete("DEVISE")
                        End If
                    End If

                    If Not String.IsNullOrWhiteSpace(l_strSQLKeys.ToString) Then
                        l_oStrSQL.Append(" UPDATE DTSPAYCPTE SET ")
                        l_oStrSQL.Append(l_strSQLKeys.ToString)
                        l_oStrSQL.Append(" WHERE COMPTE = N'")
                        l_oStrSQL.Append(p_oHashValue(UCase("COMPTE")).ToString.Replace("'", "''"))
                        l_oStrSQL.Append("'")
                        p_oCmd.CommandText = l_oStrSQL.ToString
                        p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                        l_oStrSQL.Remove(0, l_oStrSQL.Length)
                    End If
                Else
                    l_oStrSQL.Append(" INSERT INTO DTSPAYCPTE (")
                    l_oStrSQL.Append(l_strSQLKeys.ToString)
                    l_oStrSQL.Append(") VALUES (")
                    l_oStrSQL.Append(l_strSQLValues)
                    l_oStrSQL.Append(")")
                    p_oCmd.CommandText = l_oStrSQL.ToString
                    p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                End If

            ElseIf (String.Compare(p_strTypeRef, "BENEFICIARY") = 0 AndAlso String.Compare(p_strVirType, "vts") <> 0) OrElse
                (String.Compare(p_strTypeRef, "PAYEE") = 0 AndAlso String.Compare(p_strVirType, "vts") <> 0 AndAlso String.Compare(p_strVirType, "prelev") <> 0) OrElse
                (String.Compare(p_strTypeRef, "PAYOR") = 0 AndAlso String.Compare(p_strVirType, "prelev") = 0) Then

                Dim l_blnSuccess As Boolean = False
                Dim l_iMode As Integer = 0
                Dim l_iNbOfCrea As Integer = 0
                Dim l_iNbOfRej As Integer = 0
                Dim l_iNbOfMod As Integer = 0
                Dim l_iIbanMod As Integer = 0
                Dim sw As StreamWriter

                If String.Compare(p_strTypeRef, "BENEFICIARY") = 0 AndAlso String.Compare(p_strVirType, "vts") <> 0 Then
                    l_oStrSQL.Append("SELECT COUNT(*) AS CNT FROM DTSPAYBENEF WHERE BENEF_NAME = ? AND VPNAME = ?")
                    p_oCmd.CommandText = l_oStrSQL.ToString
                    p_oCmd.Parameters.Append(p_oCmd.CreateParameter("BENEF_NAME", ADODB.DataTypeEnum.adWChar, ADODB.ParameterDirectionEnum.adParamInput, 35, p_oHashValue(UCase("BENEF_NAME")).ToString()))
                    p_oCmd.Parameters.Append(p_oCmd.CreateParameter("VPNAME", ADODB.DataTypeEnum.adWChar, ADODB.ParameterDirectionEnum.adParamInput, 128, Entity_Name))
                    l_oRs = p_oCmd.Execute()
                    l_oStrSQL.Remove(0, l_oStrSQL.Length)
                    p_oCmd.Parameters.Delete("BENEF_NAME")
                    p_oCmd.Parameters.Delete("VPNAME")

                    If (CInt(l_oRs.Fields("CNT").Value) <= 0) Then
                        'Enregistrer le ou les bénéficiaires en toute transitivité
                        sw = Nothing
                        RecordBenef(p_oCmd, sw, l_blnSuccess, 0, 0, p_oHashValue, p_oHashType, l_iMode, l_iNbOfCrea, l_iNbOfRej, l_iNbOfMod, l_iIbanMod)
                    End If
                    l_oRs.Close()
                    l_oRs = Nothing
                Else
                    Dim l_blnRecord As Boolean = True
                    Dim l_strOldRib As String = ""

                    l_oStrSQL.Append("SELECT BENEF_RIB,BENEF_BANK_NAME,BENEF_RIB_TYPE,BENEF_BANK_ADDRESS,BENEF_BANK_COUNTRY,BENEF_BANK_TOWN,BANK_CODE_PROV,BANK_STATE,BENEF_BIC_CODE,BENEF_BIC_CODE1 FROM DTSPAYBENEF WHERE BENEF_NAME = ? AND VPNAME = ?")
                    p_oCmd.CommandText = l_oStrSQL.ToString
                    p_oCmd.Parameters.Append(p_oCmd.CreateParameter("BENEF_NAME", ADODB.DataTypeEnum.adWChar, ADODB.ParameterDirectionEnum.adParamInput, 35, p_oHashValue(UCase("BENEF_NAME")).ToString()))
                    p_oCmd.Parameters.Append(p_oCmd.CreateParameter("VPNAME", ADODB.DataTypeEnum.adWChar, ADODB.ParameterDirectionEnum.adParamInput, 128, Entity_Name))
                    l_oRs = p_oCmd.Execute()
                    l_oStrSQL.Remove(0, l_oStrSQL.Length)
                    p_oCmd.Parameters.Delete("BENEF_NAME")
                    p_oCmd.Parameters.Delete("VPNAME")

                    If Not l_oRs.EOF AndAlso String.Compare(l_oRs.Fields("BENEF_RIB").Value.ToString(), p_oHashValue(UCase("BENEF_RIB")).ToString()) <> 0 Then
                        l_blnRecord = False
                        l_strOldRib = p_oHashValue(UCase("BENEF_RIB")).ToString()

                        l_oStrSQL.Append("INSERT INTO DTSPAYBENEFCPTE (BENEF_NAME,VPNAME,BENEF_RIB,BENEF_BANK_NAME,BENEF_BANK_COUNTRY,BENEF_BANK_BIC,BENEF_RIB_TYPE,BENEF_IBAN_COUNTRY)")
                        l_oStrSQL.Append(" VALUES ('")
                        l_oStrSQL.Append(p_oHashValue(UCase("BENEF_NAME")).ToString.Replace("'", "''"))
                        l_oStrSQL.Append("',")
                        l_oStrSQL.Append("'")
                        l_oStrSQL.Append(Replace(Entity_Name, "'", "''"))
                        l_oStrSQL.Append("',")
                        l_oStrSQL.Append("'")
                        l_oStrSQL.Append(p_oHashValue(UCase("BENEF_RIB")).ToString.Replace("'", "''"))
                        l_oStrSQL.Append("',")
                        l_oStrSQL.Append("'")
                        l_oStrSQL.Append(p_oHashValue(UCase("BENEF_BANK_NAME")).ToString.Replace("'", "''"))
                        l_oStrSQL.Append("',")
                        l_oStrSQL.Append("'")
                        l_oStrSQL.Append(Convert.ToString(p_oHashValue(UCase("BENEF_BANK_COUNTRY"))).Replace("'", "''"))
                        l_oStrSQL.Append("',")
                        l_oStrSQL.Append("'")
                        l_oStrSQL.Append(Convert.ToString(p_oHashValue(UCase("BENEF_BIC_CODE"))).Replace("'", "''"))
                        l_oStrSQL.Append("',")
                        Select Case p_oHashValue(UCase("BENEF_RIB_TYPE")).ToString
                            Case "Local"
                                l_oStrSQL.Append("0,")
                            Case "IBAN"
                                l_oStrSQL.Append("1,")
                            Case "BBAN"
                                l_oStrSQL.Append("2,")
                            Case Else
                                l_oStrSQL.Append("NULL,")
                        End Select
                        l_oStrSQL.Append("'")
                        l_oStrSQL.Append(Convert.ToString(p_oHashValue(UCase("BENEF_BANK_COUNTRY"))).Replace("'", "''"))
                        l_oStrSQL.Append("')")


                        p_oHashValue(UCase("BENEF_RIB")) = If(l_oRs.Fields("BENEF_RIB").Value Is DBNull.Value, "", l_oRs.Fields("BENEF_RIB").Value.ToString())
                        p_oHashValue(UCase("BENEF_BANK_NAME")) = If(l_oRs.Fields("BENEF_BANK_NAME").Value Is DBNull.Value, "", l_oRs.Fields("BENEF_BANK_NAME").Value.ToString())
                        p_oHashValue(UCase("BENEF_RIB_TYPE")) = If(l_oRs.Fields("BENEF_RIB_TYPE").Value Is DBNull.Value, "", l_oRs.Fields("BENEF_RIB_TYPE").Value.ToString())

                        Select Case p_oHashValue(UCase("BENEF_RIB_TYPE")).ToString
                            Case "0"
                                p_oHashValue(UCase("BENEF_RIB_TYPE")) = "Local"
                            Case "1"
                                p_oHashValue(UCase("BENEF_RIB_TYPE")) = "IBAN"
                            Case "2"
                                p_oHashValue(UCase("BENEF_RIB_TYPE")) = "BBAN"
                        End Select

                        p_oHashValue(UCase("BENEF_BANK_ADDRESS")) = If(l_oRs.Fields("BENEF_BANK_ADDRESS").Value Is DBNull.Value, "", l_oRs.Fields("BENEF_BANK_ADDRESS").Value.ToString())
                        p_oHashValue(UCase("BENEF_BANK_COUNTRY")) = If(l_oRs.Fields("BENEF_BANK_COUNTRY").Value Is DBNull.Value, "", l_oRs.Fields("BENEF_BANK_COUNTRY").Value.ToString())
                        p_oHashValue(UCase("BENEF_BANK_TOWN")) = If(l_oRs.Fields("BENEF_BANK_TOWN").Value Is DBNull.Value, "", l_oRs.Fields("BENEF_BANK_TOWN").Value.ToString())
                        p_oHashValue(UCase("BANK_CODE_PROV")) = If(l_oRs.Fields("BANK_CODE_PROV").Value Is DBNull.Value, "", l_oRs.Fields("BANK_CODE_PROV").Value.ToString())
                        p_oHashValue(UCase("BANK_STATE")) = If(l_oRs.Fields("BANK_STATE").Value Is DBNull.Value, "", l_oRs.Fields("BANK_STATE").Value.ToString())
                        p_oHashValue(UCase("BENEF_BIC_CODE")) = If(l_oRs.Fields("BENEF_BIC_CODE").Value Is DBNull.Value, "", l_oRs.Fields("BENEF_BIC_CODE").Value.ToString())
                        p_oHashValue(UCase("BENEF_BIC_CODE1")) = If(l_oRs.Fields("BENEF_BIC_CODE1").Value Is DBNull.Value, "", l_oRs.Fields("BENEF_BIC_CODE1").Value.ToString())

                        If Not String.IsNullOrEmpty(p_oHashValue(UCase("BENEF_BIC_CODE1")).ToString()) Then
                            p_oHashValue(UCase("IBAN_KEY")) = Me.GetIBANKeyAccount(p_oHashValue(UCase("BENEF_RIB")).ToString(), p_oHashValue(UCase("BENEF_BANK_COUNTRY")).ToString(), p_oHashValue(UCase("BENEF_BIC_CODE1")).ToString())
                        Else
                            p_oHashValue(UCase("IBAN_KEY")) = Me.GetIBANKeyAccount(p_oHashValue(UCase("BENEF_RIB")).ToString(), p_oHashValue(UCase("BENEF_BANK_COUNTRY")).ToString(), p_oHashValue(UCase("BENEF_BIC_CODE")).ToString())
                        End If

                    End If

                    l_oRs.Close()
                    l_oRs = Nothing

                    If Not l_blnRecord Then
                        p_oCmd.CommandText = "DELETE FROM DTSPAYBENEFCPTE WHERE BENEF_NAME = '" & p_oHashValue(UCase("BENEF_NAME")).ToString().Replace("'", "''") & "' AND VPNAME = '" & Replace(Entity_Name, "'", "''") & "' AND BENEF_RIB = '" & l_strOldRib.Replace("'", "''") & "'"
                        p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

                        p_oCmd.CommandText = l_oStrSQL.ToString
                        p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                        l_oStrSQL.Remove(0, l_oStrSQL.Length)
                    End If

                    sw = Nothing
                    RecordBenef(p_oCmd, sw, l_blnSuccess, 0, 0, p_oHashValue, p_oHashType, l_iMode, l_iNbOfCrea, l_iNbOfRej, l_iNbOfMod, l_iIbanMod)
                End If

            ElseIf String.Compare(p_strTypeRef, "SUFFIXPAYOR") = 0 OrElse String.Compare(p_strTypeRef, "SUFFIXORDERING") = 0 Then
                If String.Compare(p_strVirType, "prelev") <> 0 Then
                    'Si le type et le nom du suffixe existent
                    If Not String.IsNullOrEmpty(p_oHashValue(UCase("SUFFIX_TYPE")).ToString) AndAlso _
                    Not String.IsNullOrEmpty(p_oHashValue(UCase("SUFFIX_NAME")).ToString) Then

                        l_oStrSQL.Append("SELECT COUNT(*) AS CNT FROM DTSPAYSUFFIXE where VPNAME = ?")
                        l_oStrSQL.Append(" and CODEAGENCE = ?")
                        l_oStrSQL.Append(" and ENTITE = ?")
                        l_oStrSQL.Append(" and BANQUE = ?")
                        l_oStrSQL.Append(" and IDCAT = ?")
                        l_oStrSQL.Append(" and TYPETRANS = ?")
                        l_oStrSQL.Append(" and ACCOUNT = ?")
                        p_oCmd.CommandText = l_oStrSQL.ToString
                        p_oCmd.Parameters.Append(p_oCmd.CreateParameter("VPNAME", ADODB.DataTypeEnum.adWChar, ADODB.ParameterDirectionEnum.adParamInput, 128, p_oHashValue(UCase("VPNAME")).ToString()))
                        p_oCmd.Parameters.Append(p_oCmd.CreateParameter("CODEAGENCE", ADODB.DataTypeEnum.adWChar, ADODB.ParameterDirectionEnum.adParamInput, 20, p_oHashValue(UCase("CODEAGENCE")).ToString()))
                        p_oCmd.Parameters.Append(p_oCmd.CreateParameter("ENTITE", ADODB.DataTypeEnum.adWChar, ADODB.ParameterDirectionEnum.adParamInput, 128, p_oHashValue(UCase("ENTITE")).ToString()))
                        p_oCmd.Parameters.Append(p_oCmd.CreateParameter("BANQUE", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 128, p_oHashValue(UCase("BANQUE")).ToString()))
                        p_oCmd.Parameters.Append(p_oCmd.CreateParameter("IDCAT", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 128, Convert.ToString(p_oHashValue(UCase("IDCAT")))))
                        p_oCmd.Parameters.Append(p_oCmd.CreateParameter("TYPETRANS", ADODB.DataTypeEnum.adNumeric, ADODB.ParameterDirectionEnum.adParamInput, 0, Short.Parse(p_oHashValue(UCase("TYPETRANS")).ToString())))
                        p_oCmd.Parameters(5).NumericScale = 0
                        p_oCmd.Parameters(5).Precision = 5
                        p_oCmd.Parameters.Append(p_oCmd.CreateParameter("ACCOUNT", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, 50, p_oHashValue(UCase("ACCOUNT")).ToString()))

                        l_oRs = p_oCmd.Execute()
                        l_oStrSQL.Remove(0, l_oStrSQL.Length)
                        p_oCmd.Parameters.Delete("VPNAME")
                        p_oCmd.Parameters.Delete("CODEAGENCE")
                        p_oCmd.Parameters.Delete("ENTITE")
                        p_oCmd.Parameters.Delete("BANQUE")
                        p_oCmd.Parameters.Delete("IDCAT")
                        p_oCmd.Parameters.Delete("TYPETRANS")
                        p_oCmd.Parameters.Delete("ACCOUNT")

                        If CInt(l_oRs.Fields("CNT").Value) > 0 Then
                            l_strStatus = "UPDATE"
                        End If

                        l_oRs.Close()
                        l_oRs = Nothing

                        m_CreateSqlRequest(p_oHashValue, p_oHashType, l_strSQLKeys, l_strSQLValues, l_strStatus, ",VPNAME,CODEAGENCE,ENTITE,BANQUE,TYPETRANS,ACCOUNT,")

                        If String.Compare(l_strStatus, "UPDATE") = 0 Then
                            If String.IsNullOrWhiteSpace(l_strSQLKeys.ToString) Then
                                Exit Sub
                            End If

                            l_oStrSQL.Append(" UPDATE DTSPAYSUFFIXE Set ")
                            l_oStrSQL.Append(l_strSQLKeys.ToString)
                            l_oStrSQL.Append(" where VPNAME = ?")
                            l_oStrSQL.Append(" and CODEAGENCE = ?")
                            l_oStrSQL.Append(" and ENTITE = ?")
                            l_oStrSQL.Append(" and BANQUE = ?")
                            l_oStrSQL.Append(" and IDCAT = ?")
                            l_oStrSQL.Append(" and TYPETRANS = ?")
                            l_oStrSQL.Append(" and ACCOUNT = ?")

                            p_oCmd.CommandText = l_oStrSQL.ToString
                            p_oCmd.Parameters.Append(p_oCmd.CreateParameter("VPNAME", ADODB.DataTypeEnum.adWChar, ADODB.ParameterDirectionEnum.adParamInput, 128, p_oHashValue(UCase("VPNAME")).ToString()))
                            p_oCmd.Parameters.Append(p_oCmd.CreateParameter("CODEAGENCE", ADODB.DataTypeEnum.adWChar, ADODB.ParameterDirectionEnum.adParamInput, 20, p_oHashValue(UCase("CODEAGENCE")).ToString()))
                            p_oCmd.Parameters.Append(p_oCmd.CreateParameter("ENTITE", ADODB.DataTypeEnum.adWChar, ADODB.ParameterDirectionEnum.adParamInput, 128, p_oHashValue(UCase("ENTITE")).ToString()))
                            p_oCmd.Parameters.Append(p_oCmd.CreateParameter("BANQUE", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 128, p_oHashValue(UCase("BANQUE")).ToString()))
                            p_oCmd.Parameters.Append(p_oCmd.CreateParameter("IDCAT", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 128, Convert.ToString(p_oHashValue(UCase("IDCAT")))))
                            p_oCmd.Parameters.Append(p_oCmd.CreateParameter("TYPETRANS", ADODB.DataTypeEnum.adNumeric, ADODB.ParameterDirectionEnum.adParamInput, 0, Short.Parse(p_oHashValue(UCase("TYPETRANS")).ToString())))
                            p_oCmd.Parameters(5).NumericScale = 0
                            p_oCmd.Parameters(5).Precision = 5
                            p_oCmd.Parameters.Append(p_oCmd.CreateParameter("ACCOUNT", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, 50, p_oHashValue(UCase("ACCOUNT")).ToString()))

                            p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                            p_oCmd.Parameters.Delete("VPNAME")
                            p_oCmd.Parameters.Delete("CODEAGENCE")
                            p_oCmd.Parameters.Delete("ENTITE")
                            p_oCmd.Parameters.Delete("BANQUE")
                            p_oCmd.Parameters.Delete("IDCAT")
                            p_oCmd.Parameters.Delete("TYPETRANS")
                            p_oCmd.Parameters.Delete("ACCOUNT")
                        Else
                            l_oStrSQL.Append(" INSERT INTO DTSPAYSUFFIXE (")
                            l_oStrSQL.Append(l_strSQLKeys.ToString)
                            l_oStrSQL.Append(") VALUES (")
                            l_oStrSQL.Append(l_strSQLValues)
                            l_oStrSQL.Append(")")

                            p_oCmd.CommandText = l_oStrSQL.ToString
                            p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                        End If
                    End If
                End If
            ElseIf String.Compare(p_strTypeRef, "MANDAT") = 0 Then
                l_oStrSQL.Append("SELECT COUNT(*) AS CNT FROM DTSPAYMANDAT where VPNAME = ? and IDMANDAT = ?")
                p_oCmd.CommandText = l_oStrSQL.ToString
                p_oCmd.Parameters.Append(p_oCmd.CreateParameter("VPNAME", ADODB.DataTypeEnum.adWChar, ADODB.ParameterDirectionEnum.adParamInput, 128, p_oHashValue(UCase("VPNAME")).ToString()))
                p_oCmd.Parameters.Append(p_oCmd.CreateParameter("IDMANDAT", ADODB.DataTypeEnum.adWChar, ADODB.ParameterDirectionEnum.adParamInput, 128, p_oHashValue(UCase("IDMANDAT")).ToString()))

                l_oRs = p_oCmd.Execute()
                l_oStrSQL.Remove(0, l_oStrSQL.Length)
                p_oCmd.Parameters.Delete("VPNAME")
                p_oCmd.Parameters.Delete("IDMANDAT")

                If CInt(l_oRs.Fields("CNT").Value) > 0 Then
                    l_strStatus = "UPDATE"
                    p_oHashValue(UCase("ID_LAST_ACTION")) = "2"
                End If

                l_oRs.Close()
                l_oRs = Nothing

                m_CreateSqlRequest(p_oHashValue, p_oHashType, l_strSQLKeys, l_strSQLValues, l_strStatus, ",VPNAME,IDMANDAT,DATE_TIME_CREA,VUNAME_CREA,FULLVUNAME_CREA,")

                If String.Compare(l_strStatus, "UPDATE") = 0 Then
                    If Not String.IsNullOrWhiteSpace(l_strSQLKeys.ToString) Then
                        l_oStrSQL.Append(" UPDATE DTSPAYMANDAT SET ")
                        l_oStrSQL.Append(l_strSQLKeys.ToString)
                        l_oStrSQL.Append(" WHERE VPNAME = ? AND IDMANDAT = ?")
                        p_oCmd.CommandText = l_oStrSQL.ToString
                        p_oCmd.Parameters.Append(p_oCmd.CreateParameter("VPNAME", ADODB.DataTypeEnum.adWChar, ADODB.ParameterDirectionEnum.adParamInput, 128, p_oHashValue(UCase("VPNAME")).ToString()))
                        p_oCmd.Parameters.Append(p_oCmd.CreateParameter("IDMANDAT", ADODB.DataTypeEnum.adWChar, ADODB.ParameterDirectionEnum.adParamInput, 128, p_oHashValue(UCase("IDMANDAT")).ToString()))
                        p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                        p_oCmd.Parameters.Delete("VPNAME")
                        p_oCmd.Parameters.Delete("IDMANDAT")
                    End If
                Else
                    l_oStrSQL.Append(" INSERT INTO DTSPAYMANDAT (")
                    l_oStrSQL.Append(l_strSQLKeys.ToString)
                    l_oStrSQL.Append(") VALUES (")
                    l_oStrSQL.Append(l_strSQLValues)
                    l_oStrSQL.Append(")")

                    p_oCmd.CommandText = l_oStrSQL.ToString
                    p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                End If
            ElseIf String.Compare(p_strTypeRef, "MANDATHST") = 0 Then
                l_oStrSQL.Append(" DELETE FROM DTSPAYMANDATHST WHERE DATE_TIME_CREA < DATE_TIME_CREA - 90  AND VPNAME = ? AND IDMANDAT = ?")
                p_oCmd.CommandText = l_oStrSQL.ToString
                p_oCmd.Parameters.Append(p_oCmd.CreateParameter("VPNAME", ADODB.DataTypeEnum.adWChar, ADODB.ParameterDirectionEnum.adParamInput, 128, p_oHashValue(UCase("VPNAME")).ToString()))
                p_oCmd.Parameters.Append(p_oCmd.CreateParameter("IDMANDAT", ADODB.DataTypeEnum.adWChar, ADODB.ParameterDirectionEnum.adParamInput, 128, p_oHashValue(UCase("IDMANDAT")).ToString()))
                p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                l_oStrSQL.Remove(0, l_oStrSQL.Length)
                p_oCmd.Parameters.Delete("VPNAME")
                p_oCmd.Parameters.Delete("IDMANDAT")

                m_CreateSqlRequest(p_oHashValue, p_oHashType, l_strSQLKeys, l_strSQLValues, l_strStatus, "")

                l_oStrSQL.Append(" INSERT INTO DTSPAYMANDATHST (")
                l_oStrSQL.Append(l_strSQLKeys.ToString)
                l_oStrSQL.Append(") VALUES (")
                l_oStrSQL.Append(l_strSQLValues)
                l_oStrSQL.Append(")")

                p_oCmd.CommandText = l_oStrSQL.ToString
                p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
            End If
        Catch ex As Exception
            Call FreeDbContext(l_oRs, Nothing, Nothing, 0)
            If Not WriteStackTrace Then
                WriteStackTrace = True
                Call RaiseComException("[2033]" + ex.Message + "<!--" + ex.StackTrace + "-->")
            Else
                Call RaiseComException("[2033]" + ex.Message)
            End If
        Finally
            l_oStrSQL = Nothing
        End Try
    End Sub
#End Region

#End Region

End Class
