Option Strict Off
Option Explicit On
Imports System.Text
Imports Microsoft.VisualBasic
Imports System.Collections.Generic
Imports ADODB

Partial Public Class ImplIMP
    Inherits BASE

    Private Function m_ImpBenefInDatabase( _
        ByRef p_oHashBenefValue As Hashtable, _
        ByRef p_hwdRptRejectFile As System.IO.StreamWriter, _
        ByVal p_intI As Integer, _
        ByRef p_oCmd As Command, _
        ByVal p_iMode As Integer, _
        ByRef p_oHashBenefType As Hashtable, _
        ByRef p_iNbOfCrea As Integer, _
        ByRef p_iNbOfMod As Integer, _
        ByVal p_strOldCpte As String) As Boolean

        Dim l_b_valid As Boolean
        Dim l_iAccessBenef As Integer
        Dim l_p_tabForAvailBenef() As String
        Dim l_iTmp As Integer
        Dim l_strFieldsList As New StringBuilder("", 2048)
        Dim l_strValuesList As New StringBuilder("", 2048)
        Dim l_strValue As String = ""
        Dim l_ObjEnum As IDictionaryEnumerator = Nothing
        Dim l_strReq As New StringBuilder("", 4096)
        Dim l_oRs As Recordset = Nothing
        Dim l_iStatusBenef As Integer
        Dim l_bFromCP As Boolean = False

        Try
            l_b_valid = False
            If (CP_Type = 1 OrElse _
                String.IsNullOrEmpty(p_oHashBenefValue("LOCAL_OR_CENTRAL").ToString) OrElse _
                String.Compare(p_oHashBenefValue("LOCAL_OR_CENTRAL").ToString, "LOCAL") = 0) Then
                '-> Local benef
                l_bFromCP = True
            End If

            If (p_iMode = 2) Then
                '----------------------------UPDATE-----------------------------
                '***** Effectuer un Update de bénéf dans DTSPAYBENEF pour les champs paramétrés
                '***** (cf BENEFICIAIRY RALMEDEX dans Desktop)

                '--- Contrôle du mode strict, s'il est activé, compte du bénéf != compte d'origine -> invalidation du bénéf
                If (m_GetModeStrict(p_oCmd)) AndAlso _
                        (String.Compare(p_strOldCpte, p_oHashBenefValue("BENEF_RIB").ToString) <> 0) Then
                    p_oHashBenefValue("VALIDTIERS") = "0"
                End If

                p_oHashBenefValue("STATUS_ACTION") = CStr(3)

                l_ObjEnum = p_oHashBenefValue.GetEnumerator

                While (l_ObjEnum.MoveNext)
                    If (m_iCanUpdateBenefFromMdtheque = 2) Then
                        'mise à jour autorisée
                        If (String.Compare(l_ObjEnum.Key.ToString, "BENEF_RIB") = 0) OrElse _
                            (String.Compare(l_ObjEnum.Key.ToString, "VALIDTIERS") = 0) OrElse _
                            (String.Compare(l_ObjEnum.Key.ToString, "BENEF_BANK_COUNTRY") = 0) OrElse _
                            (String.Compare(l_ObjEnum.Key.ToString, "STATUS_VUNAME") = 0) OrElse _
                            (String.Compare(l_ObjEnum.Key.ToString, "STATUS_FULLVUNAME") = 0) OrElse _
                            (String.Compare(l_ObjEnum.Key.ToString, "TYPE") = 0) OrElse _
                            (String.Compare(l_ObjEnum.Key.ToString, "BENEF_RIB_TYPE") = 0) OrElse _
                            (String.Compare(l_ObjEnum.Key.ToString, "STATUS_ACTION") = 0) OrElse _
                            (String.Compare(l_ObjEnum.Key.ToString, "IDMANDAT") = 0) Then
                            l_strValue = l_ObjEnum.Value.ToString
                            If Not String.IsNullOrEmpty(l_strValue) Then
                                Me.FormatValue(l_strValue, p_oHashBenefType(l_ObjEnum.Key.ToString).ToString)
                                If l_strFieldsList.Length = 0 Then
                                    l_strFieldsList.Append(l_ObjEnum.Key.ToString)
                                    l_strFieldsList.Append("=")
                                    l_strFieldsList.Append(l_strValue)
                                Else
                                    l_strFieldsList.Append(",")
                                    l_strFieldsList.Append(l_ObjEnum.Key.ToString)
                                    l_strFieldsList.Append("=")
                                    l_strFieldsList.Append(l_strValue)
                                End If
                            End If
                        End If
                    ElseIf (m_iCanUpdateBenefFromMdtheque = 1) Then
                        'mise à jour autorisée et obligatoire
                        If (String.Compare(l_ObjEnum.Key.ToString, "BENEF_RIB") = 0) OrElse _
                            (String.Compare(l_ObjEnum.Key.ToString, "VALIDTIERS") = 0) OrElse _
                            (String.Compare(l_ObjEnum.Key.ToString, "BENEF_BIC_CODE") = 0) OrElse _
                            (String.Compare(l_ObjEnum.Key.ToString, "BENEF_BANK_COUNTRY") = 0) OrElse _
                            (String.Compare(l_ObjEnum.Key.ToString, "STATUS_VUNAME") = 0) OrElse _
                            (String.Compare(l_ObjEnum.Key.ToString, "STATUS_FULLVUNAME") = 0) OrElse _
                            (String.Compare(l_ObjEnum.Key.ToString, "STATUS_ACTION") = 0) OrElse _
                            (String.Compare(l_ObjEnum.Key.ToString, "BENEF_ADDRESS") = 0) OrElse _
                            (String.Compare(l_ObjEnum.Key.ToString, "BENEF_POST_CODE") = 0) OrElse _
                            (String.Compare(l_ObjEnum.Key.ToString, "BENEF_TOWN") = 0) OrElse _
                            (String.Compare(l_ObjEnum.Key.ToString, "TYPE") = 0) OrElse _
                            (String.Compare(l_ObjEnum.Key.ToString, "BENEF_RIB_TYPE") = 0) OrElse _
                            (String.Compare(l_ObjEnum.Key.ToString, "BENEF_COUNTRY") = 0) OrElse _
                            (String.Compare(l_ObjEnum.Key.ToString, "IDMANDAT") = 0) Then
                            l_strValue = l_ObjEnum.Value.ToString
                            If Not String.IsNullOrEmpty(l_strValue) Then
                                Me.FormatValue(l_strValue, p_oHashBenefType(l_ObjEnum.Key.ToString).ToString)
                                If l_strFieldsList.Length = 0 Then
                                    l_strFieldsList.Append(l_ObjEnum.Key.ToString)
                                    l_strFieldsList.Append("=")
                                    l_strFieldsList.Append(l_strValue)
                                Else
                                    l_strFieldsList.Append(",")
                                    l_strFieldsList.Append(l_ObjEnum.Key.ToString)
                                    l_strFieldsList.Append("=")
                                    l_strFieldsList.Append(l_strValue)
                                End If
                            End If
                        End If
                    ElseIf (m_iCanUpdateBenefFromRCD = 1) Then
                        'mise à jour autorisée et obligatoire
                        If (String.Compare(l_ObjEnum.Key.ToString, "BENEF_RIB") = 0) OrElse _
                            (String.Compare(l_ObjEnum.Key.ToString, "VALIDTIERS") = 0) OrElse _
                            (String.Compare(l_ObjEnum.Key.ToString, "BENEF_BIC_CODE") = 0) OrElse _
                            (String.Compare(l_ObjEnum.Key.ToString, "BENEF_BANK_COUNTRY") = 0) OrElse _
                            (String.Compare(l_ObjEnum.Key.ToString, "STATUS_VUNAME") = 0) OrElse _
                            (String.Compare(l_ObjEnum.Key.ToString, "STATUS_FULLVUNAME") = 0) OrElse _
                            (String.Compare(l_ObjEnum.Key.ToString, "STATUS_ACTION") = 0) OrElse _
                            (String.Compare(l_ObjEnum.Key.ToString, "BENEF_RIB_TYPE") = 0) OrElse _
                            (String.Compare(l_ObjEnum.Key.ToString, "BENEF_LABEL") = 0) Then
                            l_strValue = l_ObjEnum.Value.ToString
                            If Not String.IsNullOrEmpty(l_strValue) Then
                                Me.FormatValue(l_strValue, p_oHashBenefType(l_ObjEnum.Key.ToString).ToString)
                                If l_strFieldsList.Length = 0 Then
                                    l_strFieldsList.Append(l_ObjEnum.Key.ToString)
                                    l_strFieldsList.Append("=")
                                    l_strFieldsList.Append(l_strValue)
                                Else
                                    l_strFieldsList.Append(",")
                                    l_strFieldsList.Append(l_ObjEnum.Key.ToString)
                                    l_strFieldsList.Append("=")
                                    l_strFieldsList.Append(l_strValue)
                                End If
                            End If
                        End If
                    ElseIf (m_iUpdateBenefFromWhiteList = 1) Then
                        'mise à jour autorisée et obligatoire
                        If (String.Compare(l_ObjEnum.Key.ToString, "BENEF_RIB") = 0) OrElse _
                            (String.Compare(l_ObjEnum.Key.ToString, "VALIDTIERS") = 0) OrElse _
                            (String.Compare(l_ObjEnum.Key.ToString, "BENEF_BIC_CODE") = 0) OrElse _
                            (String.Compare(l_ObjEnum.Key.ToString, "BENEF_BANK_COUNTRY") = 0) OrElse _
                            (String.Compare(l_ObjEnum.Key.ToString, "STATUS_VUNAME") = 0) OrElse _
                            (String.Compare(l_ObjEnum.Key.ToString, "STATUS_FULLVUNAME") = 0) OrElse _
                            (String.Compare(l_ObjEnum.Key.ToString, "STATUS_ACTION") = 0) OrElse _
                            (String.Compare(l_ObjEnum.Key.ToString, "BENEF_RIB_TYPE") = 0) OrElse _
                            (String.Compare(l_ObjEnum.Key.ToString, "BENEF_LABEL") = 0) OrElse _
                            (String.Compare(l_ObjEnum.Key.ToString, "BENEF_COUNTRY") = 0) OrElse _
                            (String.Compare(l_ObjEnum.Key.ToString, "BENEF_ADDRESS") = 0) OrElse _
                            (String.Compare(l_ObjEnum.Key.ToString, "BENEF_TOWN") = 0) OrElse _
                            (String.Compare(l_ObjEnum.Key.ToString, "BENEF_POST_CODE") = 0) OrElse _
                            (String.Compare(l_ObjEnum.Key.ToString, "ID_NATIONAL") = 0) OrElse _
                            (String.Compare(l_ObjEnum.Key.ToString, "BENEF_ID_OTHER_TYPE") = 0) OrElse _
                            (String.Compare(l_ObjEnum.Key.ToString, "BENEF_ID_OTHER") = 0) OrElse _
                            (String.Compare(l_ObjEnum.Key.ToString, "BENEF_BIRTHDATE") = 0) OrElse _
                            (String.Compare(l_ObjEnum.Key.ToString, "BENEF_BIRTHCITY") = 0) OrElse _
                            (String.Compare(l_ObjEnum.Key.ToString, "BENEF_BIRTHCOUNTRY") = 0) OrElse _
                            (String.Compare(l_ObjEnum.Key.ToString, "BENEF_BANK_NAME") = 0) OrElse _
                            (String.Compare(l_ObjEnum.Key.ToString, "BENEF_LABEL") = 0) Then
                            l_strValue = l_ObjEnum.Value.ToString
                            If Not String.IsNullOrEmpty(l_strValue) Then
                                Me.FormatValue(l_strValue, p_oHashBenefType(l_ObjEnum.Key.ToString).ToString)
                                If l_strFieldsList.Length = 0 Then
                                    l_strFieldsList.Append(l_ObjEnum.Key.ToString)
                                    l_strFieldsList.Append("=")
                                    l_strFieldsList.Append(l_strValue)
                                Else
                                    l_strFieldsList.Append(",")
                                    l_strFieldsList.Append(l_ObjEnum.Key.ToString)
                                    l_strFieldsList.Append("=")
                                    l_strFieldsList.Append(l_strValue)
                                End If
                            End If
                        End If
                    Else
                        'Champs non modifiables
                        If (String.Compare(l_ObjEnum.Key.ToString, "BENEFICIARY_GROUP") <> 0) AndAlso _
                            (String.Compare(l_ObjEnum.Key.ToString, "BENEF_NAME") <> 0) AndAlso _
                            (String.Compare(l_ObjEnum.Key.ToString, "IBAN_KEY") <> 0) AndAlso _
                            (String.Compare(l_ObjEnum.Key.ToString, "AVAILABLE_FOR") <> 0) AndAlso _
                            (String.Compare(l_ObjEnum.Key.ToString, "LOCAL_OR_CENTRAL") <> 0) AndAlso _
                            (String.Compare(l_ObjEnum.Key.ToString, "VPNAME") <> 0) AndAlso _
                            (String.Compare(l_ObjEnum.Key.ToString, "OTHERACCTLIST") <> 0) Then
                            l_strValue = l_ObjEnum.Value.ToString
                            If Not String.IsNullOrEmpty(l_strValue) Then
                                Me.FormatValue(l_strValue, p_oHashBenefType(l_ObjEnum.Key.ToString).ToString)
                                If l_strFieldsList.Length = 0 Then
                                    l_strFieldsList.Append(l_ObjEnum.Key.ToString)
                                    l_strFieldsList.Append("=")
                                    l_strFieldsList.Append(l_strValue)
                                Else
                                    l_strFieldsList.Append(",")
                                    l_strFieldsList.Append(l_ObjEnum.Key.ToString)
                                    l_strFieldsList.Append("=")
                                    l_strFieldsList.Append(l_strValue)
                                End If
                            End If
                        End If
                    End If
                End While

                If l_bFromCP Then
                    l_strReq.Append(" UPDATE DTSPAYBENEF SET ")
                    l_strReq.Append(l_strFieldsList.ToString)
                    l_strReq.Append(" WHERE BENEF_NAME = N'")
                    l_strReq.Append(p_oHashBenefValue("BENEF_NAME").ToString.Replace("'", "''"))
                    l_strReq.Append("' AND VPNAME = '")
                    l_strReq.Append(p_oHashBenefValue("VPNAME").ToString.Replace("'", "''"))
                    l_strReq.Append("'")
                ElseIf String.Compare(p_oHashBenefValue("LOCAL_OR_CENTRAL").ToString, "GLOBAL") = 0 Then
                    l_strReq.Append(" UPDATE DTSPAYBENEF SET ")
                    l_strReq.Append(l_strFieldsList.ToString)
                    l_strReq.Append(" WHERE BENEF_NAME = N'")
                    l_strReq.Append(p_oHashBenefValue("BENEF_NAME").ToString.Replace("'", "''"))
                    l_strReq.Append("' AND VPNAMEORI = '")
                    l_strReq.Append(p_oHashBenefValue("VPNAME").ToString.Replace("'", "''"))
                    l_strReq.Append("' AND VPNAME = '")
                    l_strReq.Append(CP_Name)
                    l_strReq.Append("'")
                End If
                p_oCmd.CommandText = l_strReq.ToString
                l_strReq.Remove(0, l_strReq.Length)

                p_oCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)

                p_iNbOfMod += 1

            Else 'Mode de sauvegarde = création
                '----------------------------CREATION-----------------------------

                If (m_iCanCreateBenefFromMdtheque = 0) Then

                    If (l_bFromCP) Then
                        '--- Bénéficiaire LOCAL
                        If m_GetGestRule(p_oCmd) = 1 Then
                            p_oHashBenefValue("VALIDTIERS") = "0"
                        Else
                            p_oHashBenefValue("VALIDTIERS") = "1"
                        End If

                    Else
                        '--- Bénéficiaire CENTRAL
                        '--- Contrôle de la validité du bénéficiaire de niveau centralisateur
                        l_strReq.Append("SELECT STATUSBENEF,ACCESSBENEF FROM BENEFFICREA WHERE VPNAME = '")
                        l_strReq.Append(p_oHashBenefValue("VPNAME").ToString.Replace("'", "''"))
                        l_strReq.Append("'")
                        p_oCmd.CommandText = l_strReq.ToString
                        l_strReq.Remove(0, l_strReq.Length)

                        l_oRs = p_oCmd.Execute

                        If l_oRs.EOF Then
                            l_iStatusBenef = 0
                            l_iAccessBenef = 0
                        Else
                            l_iStatusBenef = CInt(l_oRs.Fields("STATUSBENEF").Value)
                            l_iAccessBenef = CInt(l_oRs.Fields("ACCESSBENEF").Value)
                        End If
                        FreeDbContext(l_oRs, Nothing, Nothing, 0)

                        If l_iStatusBenef = 0 Then 'Bénéficiaire créé par un niveau centralisateur (et invalide)
                            p_oHashBenefValue("VALIDTIERS") = "0"
                        Else
                            p_oHashBenefValue("VALIDTIERS") = "1"
                        End If
                    End If
                Else
                    '*** Le mode de création des bénéficiaires est donné par DTSBENEF

                    If m_GetGestRule(p_oCmd) = 1 Then 'gestion validation 1 Etape
                        '*** gestion validation 1 Etape
                        If (m_iCreateBenefValidFromMdtheque = 1) Then
                            p_oHashBenefValue("VALIDTIERS") = "1"
                        Else
                            p_oHashBenefValue("VALIDTIERS") = "0"
                        End If
                    Else
                        '*** gestion validation 2 Etapes
                        p_oHashBenefValue("VALIDTIERS") = "1"
                    End If
                    p_oHashBenefValue("SOURCE") = "1"
                    p_oHashBenefValue("IDMANDAT") = "0"
                End If

                p_oHashBenefValue("STATUS_ACTION") = CStr(0)
                l_ObjEnum = p_oHashBenefValue.GetEnumerator
                While (l_ObjEnum.MoveNext)
                    If (m_iCanCreateBenefFromMdtheque = 1) Then
                        'création autorisée et obligatoire
                        If (String.Compare(l_ObjEnum.Key.ToString, "BENEF_RIB") = 0) OrElse _
                            (String.Compare(l_ObjEnum.Key.ToString, "VALIDTIERS") = 0) OrElse _
                            (String.Compare(l_ObjEnum.Key.ToString, "BENEF_BIC_CODE") = 0) OrElse _
                            (String.Compare(l_ObjEnum.Key.ToString, "BENEF_BANK_COUNTRY") = 0) OrElse _
                            (String.Compare(l_ObjEnum.Key.ToString, "STATUS_VUNAME") = 0) OrElse _
                            (String.Compare(l_ObjEnum.Key.ToString, "STATUS_FULLVUNAME") = 0) OrElse _
                            (String.Compare(l_ObjEnum.Key.ToString, "STATUS_ACTION") = 0) OrElse _
                            (String.Compare(l_ObjEnum.Key.ToString, "BENEF_ADDRESS") = 0) OrElse _
                            (String.Compare(l_ObjEnum.Key.ToString, "BENEF_POST_CODE") = 0) OrElse _
                            (String.Compare(l_ObjEnum.Key.ToString, "BENEF_TOWN") = 0) OrElse _
                            (String.Compare(l_ObjEnum.Key.ToString, "BENEF_COUNTRY") = 0) OrElse _
                            (String.Compare(l_ObjEnum.Key.ToString, "VPNAME") = 0) OrElse _
                            (String.Compare(l_ObjEnum.Key.ToString, "BENEF_NAME") = 0) OrElse _
                            (String.Compare(l_ObjEnum.Key.ToString, "BENEF_LABEL") = 0) OrElse _
                            (String.Compare(l_ObjEnum.Key.ToString, "TYPE") = 0) OrElse _
                            (String.Compare(l_ObjEnum.Key.ToString, "BENEF_RIB_TYPE") = 0) OrElse _
                            (String.Compare(l_ObjEnum.Key.ToString, "SOURCE") = 0) Then
                            l_strValue = l_ObjEnum.Value.ToString
                            If l_strFieldsList.Length = 0 Then
                                l_strFieldsList.Append(l_ObjEnum.Key.ToString)
                            Else
                                l_strFieldsList.Append(",")
                                l_strFieldsList.Append(l_ObjEnum.Key.ToString)
                            End If
                            Me.FormatValue(l_strValue, p_oHashBenefType(l_ObjEnum.Key.ToString).ToString)
                            If l_strValuesList.Length = 0 Then
                                l_strValuesList.Append(l_strValue.ToString)
                            Else
                                l_strValuesList.Append(",")
                                l_strValuesList.Append(l_strValue.ToString)
                            End If
                        End If
                    Else
                        If (String.Compare(l_ObjEnum.Key.ToString, "BENEFICIARY_GROUP") <> 0) AndAlso _
                            (String.Compare(l_ObjEnum.Key.ToString, "IBAN_KEY") <> 0) AndAlso _
                            (String.Compare(l_ObjEnum.Key.ToString, "AVAILABLE_FOR") <> 0) AndAlso _
                            (String.Compare(l_ObjEnum.Key.ToString, "LOCAL_OR_CENTRAL") <> 0) AndAlso _
                            (String.Compare(l_ObjEnum.Key.ToString, "OTHERACCTLIST") <> 0) Then
                            'création autorisée
                            l_strValue = ""
                            If l_strFieldsList.Length = 0 Then
                                l_strFieldsList.Append(l_ObjEnum.Key.ToString)
                            Else
                                l_strFieldsList.Append(",")
                                l_strFieldsList.Append(l_ObjEnum.Key.ToString)
                            End If
                            If (String.Compare(l_ObjEnum.Key.ToString, "VPNAME") = 0) Then
                                If l_bFromCP Then
                                    l_strValue = l_ObjEnum.Value.ToString
                                Else
                                    l_strValue = CP_Name
                                End If
                            Else
                                l_strValue = l_ObjEnum.Value.ToString
                            End If
                            Me.FormatValue(l_strValue, p_oHashBenefType(l_ObjEnum.Key.ToString).ToString)
                            If l_strValuesList.Length = 0 Then
                                l_strValuesList.Append(l_strValue.ToString)
                            Else
                                l_strValuesList.Append(",")
                                l_strValuesList.Append(l_strValue.ToString)
                            End If
                        End If
                    End If
                End While
                If l_bFromCP Then
                    l_strReq.Append(" INSERT INTO DTSPAYBENEF (")
                    l_strReq.Append(l_strFieldsList.ToString)
                    l_strReq.Append(") VALUES (")
                    l_strReq.Append(l_strValuesList)
                    l_strReq.Append(")")
                Else
                    l_strReq.Append(" INSERT INTO DTSPAYBENEF (VPNAMEORI,")
                    l_strReq.Append(l_strFieldsList.ToString)
                    l_strReq.Append(") VALUES ('")
                    l_strReq.Append(Entity_Name)
                    l_strReq.Append("',")
                    l_strReq.Append(l_strValuesList)
                    l_strReq.Append(")")
                End If
                p_oCmd.CommandText = l_strReq.ToString
                l_strReq.Remove(0, l_strReq.Length)

                p_oCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)
                p_iNbOfCrea += 1
            End If

            If l_bFromCP Then
                '********************************* Bénéficiaire LOCAL
                If Not String.IsNullOrEmpty(p_oHashBenefValue("BENEFICIARY_GROUP").ToString) Then
                    Try
                        l_strReq.Append("select 1 from GRP_BENEF_LIST where IDGRP=")
                        l_strReq.Append(CLng(p_oHashBenefValue("BENEFICIARY_GROUP").ToString).ToString)
                        l_strReq.Append(" AND VPNAME='")
                        l_strReq.Append(Entity_Name)
                        l_strReq.Append("' AND BENEF_NAME=N'")
                        l_strReq.Append(p_oHashBenefValue("BENEF_NAME").ToString.Replace("'", "''"))
                        l_strReq.Append("'")
                        p_oCmd.CommandText = l_strReq.ToString
                        l_strReq.Remove(0, l_strReq.Length)

                        l_oRs = p_oCmd.Execute

                        If l_oRs.EOF Then 'le bénéficiaire n'est pas dans le groupe en cours, on le rajoute au groupe
                            FreeDbContext(l_oRs, Nothing, Nothing, 0)

                            l_strReq.Append("insert into GRP_BENEF_LIST (IDGRP,VPNAME,BENEF_NAME) values (")
                            l_strReq.Append(CLng(p_oHashBenefValue("BENEFICIARY_GROUP").ToString).ToString)
                            l_strReq.Append(",'")
                            l_strReq.Append(Entity_Name)
                            l_strReq.Append("',")
                            l_strReq.Append("N'")
                            l_strReq.Append(p_oHashBenefValue("BENEF_NAME").ToString.Replace("'", "''"))
                            l_strReq.Append("' )")
                            p_oCmd.CommandText = l_strReq.ToString
                            l_strReq.Remove(0, l_strReq.Length)

                            p_oCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)

                            If (p_iMode = 1) Then
                                l_strReq.Append("select VALIDTIERS from GRP_BENEF WHERE IDGRP = ")
                                l_strReq.Append(CLng(p_oHashBenefValue("BENEFICIARY_GROUP").ToString).ToString)
                                l_strReq.Append(" AND VPNAME = '")
                                l_strReq.Append(Entity_Name)
                                l_strReq.Append("' AND VALIDTIERS = 1") 'groupe valide
                                p_oCmd.CommandText = l_strReq.ToString
                                l_strReq.Remove(0, l_strReq.Length)

                                l_oRs = p_oCmd.Execute

                                If (Not l_oRs.EOF) Then 'Groupe VALIDTIERS=1 : le bénéficiaire est validé
                                    FreeDbContext(l_oRs, Nothing, Nothing, 0)

                                    l_strReq.Append("UPDATE DTSPAYBENEF SET VALIDTIERS = 1,STATUS_ACTION = 1001 WHERE BENEF_NAME = N'")
                                    l_strReq.Append(p_oHashBenefValue("BENEF_NAME").ToString.Replace("'", "''"))
                                    l_strReq.Append("' AND VPNAME = '")
                                    l_strReq.Append(Entity_Name)
                                    l_strReq.Append("'")
                                    p_oCmd.CommandText = l_strReq.ToString
                                    l_strReq.Remove(0, l_strReq.Length)

                                    p_oCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)
                                End If

                                FreeDbContext(l_oRs, Nothing, Nothing, 0)
                            End If
                        End If

                        FreeDbContext(l_oRs, Nothing, Nothing, 0)
                    Catch
                        Throw
                    End Try
                End If

                ' If AccountsList is empty => delete all accounts 
                Dim bFirstAccountToInsert As Boolean = True
                If (m_iUpdateBenefFromWhiteList = 1 _
                    AndAlso CType(p_oHashBenefValue("OTHERACCTLIST"), List(Of BenefOtherAccount)).Count = 0) Then
                    l_strReq.Append("DELETE FROM  DTSPAYBENEFCPTE WHERE BENEF_NAME = N'")
                    l_strReq.Append(p_oHashBenefValue("BENEF_NAME").ToString.Replace("'", "''"))
                    l_strReq.Append("' AND VPNAME = '")
                    l_strReq.Append(Entity_Name)
                    l_strReq.Append("'")
                    p_oCmd.CommandText = l_strReq.ToString
                    l_strReq.Remove(0, l_strReq.Length)
                    p_oCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)
                End If

                For Each oBenefAccount As BenefOtherAccount In CType(p_oHashBenefValue("OTHERACCTLIST"), List(Of BenefOtherAccount))
                    If bFirstAccountToInsert Then
                        l_strReq.Append("DELETE FROM  DTSPAYBENEFCPTE WHERE BENEF_NAME = N'")
                        l_strReq.Append(p_oHashBenefValue("BENEF_NAME").ToString.Replace("'", "''"))
                        l_strReq.Append("' AND VPNAME = '")
                        l_strReq.Append(Entity_Name)
                        l_strReq.Append("'")
                        p_oCmd.CommandText = l_strReq.ToString
                        l_strReq.Remove(0, l_strReq.Length)
                        p_oCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)
                    End If
                    l_strReq.Append("INSERT INTO DTSPAYBENEFCPTE (BENEF_NAME,VPNAME,BENEF_BANK_NAME,BENEF_BANK_COUNTRY,BENEF_BANK_BIC,BENEF_RIB_TYPE,BENEF_IBAN_COUNTRY,BENEF_RIB) VALUES (?,?,?,?,?,?,?,?)")

                    p_oCmd.CommandText = l_strReq.ToString
                    l_strReq.Remove(0, l_strReq.Length)

                    If bFirstAccountToInsert Then
                        ' Create parameters for query
                        p_oCmd.Parameters.Append(p_oCmd.CreateParameter("BENEF_NAME", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 35, p_oHashBenefValue("BENEF_NAME").ToString))
                        p_oCmd.Parameters.Append(p_oCmd.CreateParameter("VPNAME", DataTypeEnum.adWChar, ParameterDirectionEnum.adParamInput, 128, Entity_Name))
                        p_oCmd.Parameters.Append(p_oCmd.CreateParameter("BENEF_BANK_NAME", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 140, oBenefAccount.name))
                        p_oCmd.Parameters.Append(p_oCmd.CreateParameter("BENEF_BANK_COUNTRY", DataTypeEnum.adWChar, ParameterDirectionEnum.adParamInput, 2, oBenefAccount.country))
                        p_oCmd.Parameters.Append(p_oCmd.CreateParameter("BENEF_BANK_BIC", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 11, oBenefAccount.BIC))
                        p_oCmd.Parameters.Append(p_oCmd.CreateParameter("BENEF_RIB_TYPE", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 0, CInt(oBenefAccount.type)))
                        p_oCmd.Parameters(5).NumericScale = 0
                        p_oCmd.Parameters(5).Precision = 1
                        p_oCmd.Parameters.Append(p_oCmd.CreateParameter("BENEF_IBAN_COUNTRY", DataTypeEnum.adWChar, ParameterDirectionEnum.adParamInput, 2, oBenefAccount.IBAN_country))
                        p_oCmd.Parameters.Append(p_oCmd.CreateParameter("BENEF_RIB", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 50, oBenefAccount.account))
                        bFirstAccountToInsert = False
                    Else
                        'Update parameters for query
                        p_oCmd.Parameters("BENEF_NAME").Value = p_oHashBenefValue("BENEF_NAME").ToString
                        p_oCmd.Parameters("VPNAME").Value = Entity_Name
                        p_oCmd.Parameters("BENEF_BANK_NAME").Value = oBenefAccount.name
                        p_oCmd.Parameters("BENEF_BANK_COUNTRY").Value = oBenefAccount.country
                        p_oCmd.Parameters("BENEF_BANK_BIC").Value = oBenefAccount.BIC
                        p_oCmd.Parameters("BENEF_RIB_TYPE").Value = CInt(oBenefAccount.type)
                        p_oCmd.Parameters("BENEF_IBAN_COUNTRY").Value = oBenefAccount.IBAN_country
                        p_oCmd.Parameters("BENEF_RIB").Value = oBenefAccount.account
                    End If

                    p_oCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)
                Next

                'Remove parameters for query
                If Not bFirstAccountToInsert Then
                    For iLoop As Integer = p_oCmd.Parameters.Count - 1 To 0 Step -1
                        p_oCmd.Parameters.Delete(iLoop)
                    Next
                End If

            ElseIf (p_iMode = 1) Then
                '********************************* Bénéficiaire CENTRAL
                If (l_iAccessBenef = 0) Then
                    '--- Suppression en central ( seulement en création )
                    l_strReq.Append("DELETE FROM BENEFFIACCESS WHERE VPNAME in (SELECT VPNAME FROM ENTITE WHERE NAME_CP = '")
                    l_strReq.Append(CP_Name)
                    l_strReq.Append("') AND BENEF_NAME = N'")
                    l_strReq.Append(p_oHashBenefValue("BENEF_NAME").ToString.Replace("'", "''"))
                    l_strReq.Append("'")
                    p_oCmd.CommandText = l_strReq.ToString
                    l_strReq.Remove(0, l_strReq.Length)

                    p_oCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)

                    'Insertion en central
                    l_strReq.Append("INSERT INTO BENEFFIACCESS (VPNAME,BENEF_NAME) SELECT VPNAME,N'")
                    l_strReq.Append(p_oHashBenefValue("BENEF_NAME").ToString.Replace("'", "''"))
                    l_strReq.Append("' FROM ENTITE WHERE NAME_CP = '")
                    l_strReq.Append(CP_Name)
                    l_strReq.Append("'")
                    p_oCmd.CommandText = l_strReq.ToString

                    p_oCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)
                Else
                    '--- Suppression en niveau
                    l_strReq.Append("DELETE FROM BENEFFIACCESS WHERE VPNAME = '")
                    l_strReq.Append(Entity_Name)
                    l_strReq.Append("' AND BENEF_NAME = N'")
                    l_strReq.Append(p_oHashBenefValue("BENEF_NAME").ToString.Replace("'", "''"))
                    l_strReq.Append("'")
                    p_oCmd.CommandText = l_strReq.ToString
                    l_strReq.Remove(0, l_strReq.Length)

                    p_oCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)

                    l_strReq.Append("INSERT INTO BENEFFIACCESS (VPNAME,BENEF_NAME) values ('")
                    l_strReq.Append(Entity_Name)
                    l_strReq.Append("',N'")
                    l_strReq.Append(p_oHashBenefValue("BENEF_NAME").ToString.Replace("'", "''"))
                    l_strReq.Append("')")
                    p_oCmd.CommandText = l_strReq.ToString

                    p_oCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)
                End If
            End If

            If CP_Type = 1 Then

                If Not String.IsNullOrEmpty(p_oHashBenefValue("AVAILABLE_FOR").ToString) Then

                    If String.Compare(p_oHashBenefValue("AVAILABLE_FOR").ToString, "*") = 0 Then
                        l_strReq.Append("DELETE FROM BENEFFIACCESS WHERE VPNAME in (SELECT VPNAME FROM ENTITE WHERE NAME_CP = '")
                        l_strReq.Append(Entity_Name)
                        l_strReq.Append("') AND BENEF_NAME = N'")
                        l_strReq.Append(p_oHashBenefValue("BENEF_NAME").ToString.Replace("'", "''"))
                        l_strReq.Append("'")
                        p_oCmd.CommandText = l_strReq.ToString
                        l_strReq.Remove(0, l_strReq.Length)
                        p_oCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)

                        l_strReq.Append("INSERT INTO BENEFFIACCESS (VPNAME,BENEF_NAME) SELECT VPNAME,N'")
                        l_strReq.Append(p_oHashBenefValue("BENEF_NAME").ToString.Replace("'", "''"))
                        l_strReq.Append("' FROM ENTITE WHERE NAME_CP = '")
                        l_strReq.Append(Entity_Name)
                        l_strReq.Append("'")
                        p_oCmd.CommandText = l_strReq.ToString

                        p_oCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)

                    Else
                        l_p_tabForAvailBenef = p_oHashBenefValue("AVAILABLE_FOR").ToString.Split(";"c)
                        For l_iTmp = 0 To l_p_tabForAvailBenef.GetLength(0) - 1
                            l_strReq.Append("DELETE FROM BENEFFIACCESS WHERE VPNAME = '")
                            l_strReq.Append(l_p_tabForAvailBenef(l_iTmp).Replace("'", "''"))
                            l_strReq.Append("' AND BENEF_NAME = N'")
                            l_strReq.Append(p_oHashBenefValue("BENEF_NAME").ToString.Replace("'", "''"))
                            l_strReq.Append("'")
                            p_oCmd.CommandText = l_strReq.ToString
                            l_strReq.Remove(0, l_strReq.Length)
                            p_oCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)

                            l_strReq.Append("INSERT INTO BENEFFIACCESS (VPNAME,BENEF_NAME) values ('")
                            l_strReq.Append(l_p_tabForAvailBenef(l_iTmp).Replace("'", "''"))
                            l_strReq.Append("',N'")
                            l_strReq.Append(p_oHashBenefValue("BENEF_NAME").ToString.Replace("'", "''"))
                            l_strReq.Append("')")
                            p_oCmd.CommandText = l_strReq.ToString
                            l_strReq.Remove(0, l_strReq.Length)

                            p_oCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)
                        Next l_iTmp

                    End If

                End If

            End If

            l_b_valid = True
        Catch objException As Exception

            FreeDbContext(l_oRs, Nothing, Nothing, 0)

            If Not (WriteStackTrace) Then
                WriteStackTrace = True
                RaiseComException("[14006]" & objException.Message & "<!--" & objException.StackTrace & "-->")
            Else
                RaiseComException("[14006]" & objException.Message)
            End If

        Finally
            l_strFieldsList = Nothing
            l_strValuesList = Nothing
            l_strReq = Nothing
        End Try

        Return l_b_valid
    End Function
End Class
