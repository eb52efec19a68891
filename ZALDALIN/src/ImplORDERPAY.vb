Imports System.Text
Imports System.Globalization
Imports ADODB
Imports System.Runtime.InteropServices
Imports SEVENZIPLib
Imports SevenZip
Imports DTSCOMMONPAY.RALMEDEXService


Public Class ImplORDERPAY
    Inherits BASE
    Private Sub m_FormatSqlRequest(ByRef p_strSQLCount As StringBuilder, ByRef p_strSQLData As StringBuilder, ByRef p_objValues As REQUESTDATA, ByRef p_strFunc As String, ByRef p_oCmd As Command)
        Dim l_str_AdvancedSearch As StringBuilder = New StringBuilder("", 256)
        Dim l_str_BENEFAdvancedSearch As StringBuilder = New StringBuilder("", 256)

        Try
            If String.Compare(p_objValues.Item("TYPE").ToString, "CATEGTRANS") = 0 Then

                If CP_Type = 1 Then

                    p_strSQLCount.Append("select count(*) as NUMELMNT from CAT_TRANS_PAY where RESCP=1 AND TYPETRANS=7 AND GENERIC=0 AND VPNAME='")
                    p_strSQLCount.Append(ImplCPEntityName(Entity_Name, p_oCmd))
                    p_strSQLCount.Append("' AND {fn UCASE(LIBELLE)} like {fn UCASE(N'")
                    p_strSQLCount.Append(p_objValues.Item("WORD").ToString.Replace("'", "''"))
                    p_strSQLCount.Append("%')} ")
                    p_strSQLCount.Append(" and IDCAT not in (select IDCAT from AUTOACCTRANS where VUNAME='")
                    p_strSQLCount.Append(User_Name)
                    p_strSQLCount.Append("')")
                    p_strSQLData.Append("select IDCAT,LIBELLE from CAT_TRANS_PAY where RESCP=1 AND TYPETRANS=7 AND GENERIC=0 AND VPNAME='")
                    p_strSQLData.Append(ImplCPEntityName(Entity_Name, p_oCmd))
                    p_strSQLData.Append("' AND {fn UCASE(LIBELLE)} like {fn UCASE(N'")
                    p_strSQLData.Append(p_objValues.Item("WORD").ToString.Replace("'", "''"))
                    p_strSQLData.Append("%')} ")
                    p_strSQLData.Append(" and IDCAT not in (select IDCAT from AUTOACCTRANS where VUNAME='")
                    p_strSQLData.Append(User_Name)
                    p_strSQLData.Append("')")
                Else

                    p_strSQLCount.Append("select count(*) as NUMELMNT from CAT_TRANS_PAY where RESCP=0 AND TYPETRANS=7 AND GENERIC=0 AND VPNAME='")
                    p_strSQLCount.Append(ImplCPEntityName(Entity_Name, p_oCmd))
                    p_strSQLCount.Append("' AND {fn UCASE(LIBELLE)} like {fn UCASE(N'")
                    p_strSQLCount.Append(p_objValues.Item("WORD").ToString.Replace("'", "''"))
                    p_strSQLCount.Append("%')} AND IDCAT IN (select IDCAT from ORDERPAYACCESS where VPNAME='")
                    p_strSQLCount.Append(Entity_Name)
                    p_strSQLCount.Append("')")
                    p_strSQLCount.Append(" and IDCAT not in (select IDCAT from AUTOACCTRANS where VUNAME='")
                    p_strSQLCount.Append(User_Name)
                    p_strSQLCount.Append("')")
                    p_strSQLData.Append("select IDCAT,LIBELLE from CAT_TRANS_PAY where RESCP=0 AND TYPETRANS=7 AND GENERIC=0 AND VPNAME='")
                    p_strSQLData.Append(ImplCPEntityName(Entity_Name, p_oCmd))
                    p_strSQLData.Append("' AND {fn UCASE(LIBELLE)} like {fn UCASE(N'")
                    p_strSQLData.Append(p_objValues.Item("WORD").ToString.Replace("'", "''"))
                    p_strSQLData.Append("%')} AND IDCAT IN (select IDCAT from ORDERPAYACCESS where VPNAME='")
                    p_strSQLData.Append(Entity_Name)
                    p_strSQLData.Append("')")
                    p_strSQLData.Append(" and IDCAT not in (select IDCAT from AUTOACCTRANS where VUNAME='")
                    p_strSQLData.Append(User_Name)
                    p_strSQLData.Append("')")
                End If

                p_strFunc = "top.Global.closeFrm()"
            ElseIf String.Compare(p_objValues.Item("TYPE").ToString, "OBX_ACCOUNT") = 0 Then

                If String.Compare(p_objValues.Item("acct").ToString, "LABEL") = 0 Then

                    'Recherche suivant libelle compte libre
                    l_str_AdvancedSearch.Append(" and {fn UCASE(CPTE.LIBELLE)} like {fn UCASE(N'")
                    l_str_AdvancedSearch.Append(p_objValues.Item("WORD").ToString.Replace("'", "''"))
                    l_str_AdvancedSearch.Append("%')} ")
                Else

                    'Recherche par défaut sur le compte
                    l_str_AdvancedSearch.Append(" and {fn UCASE(CPTE.COMPTE)} like {fn UCASE(N'")
                    l_str_AdvancedSearch.Append(p_objValues.Item("WORD").ToString.Replace("'", "''"))
                    l_str_AdvancedSearch.Append("%')} ")
                End If


                p_strSQLCount.Append("select count(*) as NUMELMNT from CPTE,DEVISE,TYPE_CPTE,AGENCE where CPTE.DEVISE=DEVISE.DEVISE AND CPTE.AS_TRANSITION_CPTE = 1 and CPTE.COMPTE_ACTIF = 1 and TYPE_CPTE.CATEGORIE_COMPTE = 2 and TYPE_CPTE.NOM_COMPTE=CPTE.NOM_COMPTE and CPTE.CODEAGENCE=AGENCE.CODEAGENCE")
                p_strSQLCount.Append(" and {fn UCASE(CPTE.CODEAGENCE)} like {fn UCASE('")
                p_strSQLCount.Append(p_objValues.Item("agsearch").ToString.Replace("'", "''"))
                p_strSQLCount.Append("%')} ")
                p_strSQLCount.Append(l_str_AdvancedSearch.ToString())
                p_strSQLCount.Append(" and (TYPE_CPTE.TYPE_TRANSACTION = 2 OR TYPE_CPTE.TYPE_TRANSACTION = 3) and VPNAME='")
                p_strSQLCount.Append(Entity_Name)
                p_strSQLCount.Append("'")
                p_strSQLCount.Append(" AND {fn RTRIM(COMPTE)} IN ( select {fn RTRIM(COMPTE)} as UCMPT from USCPT where VUNAME='")
                p_strSQLCount.Append(User_Name)
                p_strSQLCount.Append("'")
                p_strSQLCount.Append(" )")

                p_strSQLData.Append("select {fn RTRIM(COMPTE)} AS COMPTE,CPTE.LIBELLE,TYPE_DEVISE,AGENCE.CODEPAYS from CPTE,DEVISE,TYPE_CPTE,AGENCE where CPTE.DEVISE=DEVISE.DEVISE AND CPTE.AS_TRANSITION_CPTE = 1 and CPTE.COMPTE_ACTIF = 1 and TYPE_CPTE.CATEGORIE_COMPTE = 2 and TYPE_CPTE.NOM_COMPTE=CPTE.NOM_COMPTE and CPTE.CODEAGENCE=AGENCE.CODEAGENCE")
                p_strSQLData.Append(" and {fn UCASE(CPTE.CODEAGENCE)} like {fn UCASE('")
                p_strSQLData.Append(p_objValues.Item("agsearch").ToString.Replace("'", "''"))
                p_strSQLData.Append("%')} ")
                p_strSQLData.Append(l_str_AdvancedSearch.ToString())
                p_strSQLData.Append(" and (TYPE_CPTE.TYPE_TRANSACTION = 2 OR TYPE_CPTE.TYPE_TRANSACTION = 3) and VPNAME='")
                p_strSQLData.Append(Entity_Name)
                p_strSQLData.Append("'")
                p_strSQLData.Append(" AND {fn RTRIM(COMPTE)} IN ( select {fn RTRIM(COMPTE)} as UCMPT from USCPT where VUNAME='")
                p_strSQLData.Append(User_Name)
                p_strSQLData.Append("'")
                p_strSQLData.Append(" ) order by CPTE.LIBELLE ASC")
                p_strFunc = "top.Global.closeFrm()"
            ElseIf String.Compare(p_objValues.Item("TYPE").ToString, "BENEF_NAME") = 0 OrElse String.Compare(p_objValues.Item("TYPE").ToString, "PAYE") = 0 Then

                If String.Compare(p_objValues.Item("benef").ToString, "NAME") = 0 Then
                    'Recherche suivant le libellé du bénéficiare
                    l_str_BENEFAdvancedSearch.Append(" and {fn UCASE(BENEF.BENEF_LABEL)} like {fn UCASE(N'")
                    l_str_BENEFAdvancedSearch.Append(p_objValues.Item("WORD").ToString.Replace("'", "''"))
                    l_str_BENEFAdvancedSearch.Append("%')} ")
                Else
                    'Recherche par défaut sur le nom du bénéficiare(Code interne)
                    l_str_BENEFAdvancedSearch.Append(" and {fn UCASE(BENEF.BENEF_NAME)} like {fn UCASE(N'")
                    l_str_BENEFAdvancedSearch.Append(p_objValues.Item("WORD").ToString.Replace("'", "''"))
                    l_str_BENEFAdvancedSearch.Append("%')} ")
                End If

                If CP_Type = 1 Then
                    p_strSQLCount.Append("select sum(NUMELMNT) as NUMELMNT from (select count(*) as NUMELMNT from BENEF where VPNAME='")
                    p_strSQLCount.Append(Entity_Name)
                    p_strSQLCount.Append("'")
                    p_strSQLCount.Append(" AND BENEF.VALIDTIERS = 1 and not BENEF_RIB Is Null and (TYPE=1 Or TYPE=3) ")
                    p_strSQLCount.Append(l_str_BENEFAdvancedSearch.ToString())

                    'Exclure les bénéficiaires des groupes affectés et des groupes
                    'auxquels l'utilisateur n'a pas un accès systématique
                    'OUI
                    p_strSQLCount.Append(" and BENEF_NAME not in (")
                    p_strSQLCount.Append(" select distinct BENEF_NAME from GRP_BENEF_LIST where IDGRP in")
                    p_strSQLCount.Append(" (select IDGRP from AUTOACCBENE where AUTOACCBENE.VUNAME='")
                    p_strSQLCount.Append(User_Name)
                    p_strSQLCount.Append("')")
                    p_strSQLCount.Append(" and VPNAME='")
                    p_strSQLCount.Append(Entity_Name)
                    p_strSQLCount.Append("'")
                    p_strSQLCount.Append(" union")
                    p_strSQLCount.Append(" select distinct BENEF_NAME from GRP_BENEF_LIST where IDGRP not in")
                    p_strSQLCount.Append(" (select IDGRP from AUTOACCBENE where AUTOACCBENE.VUNAME='")
                    p_strSQLCount.Append(User_Name)
                    p_strSQLCount.Append("')")
                    p_strSQLCount.Append(" and VPNAME='")
                    p_strSQLCount.Append(Entity_Name)
                    p_strSQLCount.Append("'")
                    p_strSQLCount.Append(") ")

                    p_strSQLCount.Append("UNION ALL ")

                    p_strSQLCount.Append("	select count(distinct(GRP_BENEF_LIST.BENEF_NAME)) as NUMELMNT from GRP_BENEF,GRP_BENEF_LIST,BENEF ")

                    p_strSQLCount.Append(" where GRP_BENEF.VPNAME='")
                    p_strSQLCount.Append(Entity_Name)
                    p_strSQLCount.Append("' ")
                    p_strSQLCount.Append(l_str_BENEFAdvancedSearch.ToString())
                    p_strSQLCount.Append(" AND BENEF.VALIDTIERS = 1 and GRP_BENEF_LIST.BENEF_NAME = BENEF.BENEF_NAME ")
                    p_strSQLCount.Append(" and GRP_BENEF.VPNAME = BENEF.VPNAME ")
                    p_strSQLCount.Append(" and GRP_BENEF_LIST.VPNAME = BENEF.VPNAME ")
                    p_strSQLCount.Append(" and not BENEF.BENEF_RIB Is Null and (BENEF.TYPE=1 Or BENEF.TYPE=3) ")
                    'Filtrer uniquement sur les groupes sans accès systèmatique
                    'pour l'utilisateur
                    p_strSQLCount.Append(" and GRP_BENEF_LIST.IDGRP NOT IN (Select IDGRP from AUTOACCBENE where AUTOACCBENE.VUNAME='")
                    p_strSQLCount.Append(User_Name)
                    p_strSQLCount.Append("')")

                    p_strSQLCount.Append(" and GRP_BENEF.IDGRP=GRP_BENEF_LIST.IDGRP ) CNTBENEF")

                    p_strSQLData.Append("select BENEF_NAME AS BN,BENEF.BENEF_LABEL,BENEF_COUNTRY,BENEF_BANK_NAME,BENEF_BANK_COUNTRY,BENEF_BIC_CODE,BENEF_RIB_TYPE,BENEF_RIB,BENEF_TOWN,BENEF_BANK_TOWN from BENEF where VPNAME='")
                    p_strSQLData.Append(Entity_Name)
                    p_strSQLData.Append("'")
                    p_strSQLData.Append(" AND BENEF.VALIDTIERS = 1 and not BENEF_RIB Is Null and (TYPE=1 Or TYPE=3) ")
                    p_strSQLData.Append(l_str_BENEFAdvancedSearch.ToString())

                    'Exclure les bénéficiaires des groupes affectés et des groupes
                    'auxquels l'utilisateur n'a pas un accès systématique
                    'OUI
                    p_strSQLData.Append(" and BENEF_NAME not in (")
                    p_strSQLData.Append(" select distinct BENEF_NAME from GRP_BENEF_LIST where IDGRP in")
                    p_strSQLData.Append(" (select IDGRP from AUTOACCBENE where AUTOACCBENE.VUNAME='")
                    p_strSQLData.Append(User_Name)
                    p_strSQLData.Append("')")
                    p_strSQLData.Append(" and VPNAME='")
                    p_strSQLData.Append(Entity_Name)
                    p_strSQLData.Append("'")
                    p_strSQLData.Append(" union")
                    p_strSQLData.Append(" select distinct BENEF_NAME from GRP_BENEF_LIST where IDGRP not in")
                    p_strSQLData.Append(" (select IDGRP from AUTOACCBENE where AUTOACCBENE.VUNAME='")
                    p_strSQLData.Append(User_Name)
                    p_strSQLData.Append("')")
                    p_strSQLData.Append(" and VPNAME='")
                    p_strSQLData.Append(Entity_Name)
                    p_strSQLData.Append("'")
                    p_strSQLData.Append(") ")

                    p_strSQLData.Append("UNION ")

                    p_strSQLData.Append("select distinct(GRP_BENEF_LIST.BENEF_NAME) AS BN,BENEF.BENEF_LABEL,BENEF_COUNTRY,BENEF_BANK_NAME,BENEF_BANK_COUNTRY,BENEF_BIC_CODE,BENEF_RIB_TYPE,BENEF_RIB,BENEF_TOWN,BENEF_BANK_TOWN from GRP_BENEF,GRP_BENEF_LIST,BENEF ")

                    p_strSQLData.Append(" where GRP_BENEF.VPNAME='")
                    p_strSQLData.Append(Entity_Name)
                    p_strSQLData.Append("' ")
                    p_strSQLData.Append(l_str_BENEFAdvancedSearch.ToString())
                    p_strSQLData.Append(" AND BENEF.VALIDTIERS = 1 and GRP_BENEF_LIST.BENEF_NAME = BENEF.BENEF_NAME ")
                    p_strSQLData.Append(" and GRP_BENEF.VPNAME = BENEF.VPNAME ")
                    p_strSQLData.Append(" and GRP_BENEF_LIST.VPNAME = BENEF.VPNAME ")
                    p_strSQLData.Append(" and not BENEF.BENEF_RIB Is Null and (BENEF.TYPE=1 Or BENEF.TYPE=3) ")
                    'Filtrer uniquement sur les groupes sans accès systèmatique
                    'pour l'utilisateur
                    p_strSQLData.Append(" and GRP_BENEF_LIST.IDGRP NOT IN (Select IDGRP from AUTOACCBENE where AUTOACCBENE.VUNAME='")
                    p_strSQLData.Append(User_Name)
                    p_strSQLData.Append("')")

                    p_strSQLData.Append(" and GRP_BENEF.IDGRP=GRP_BENEF_LIST.IDGRP ORDER BY BN ASC")
                Else

                    p_strSQLCount.Append("select count(*) as NUMELMNT from BENEF where VPNAME='")
                    p_strSQLCount.Append(ImplCPEntityName(Entity_Name, Nothing))
                    p_strSQLCount.Append("'")
                    p_strSQLCount.Append(" AND BENEF.VALIDTIERS = 1 and not BENEF_RIB Is Null and (TYPE=1 Or TYPE=3) ")
                    p_strSQLCount.Append(l_str_BENEFAdvancedSearch.ToString())
                    p_strSQLCount.Append(" and BENEF_NAME in ( SELECT BENEF_NAME FROM BENEFFIACCESS WHERE VPNAME = '")
                    p_strSQLCount.Append(Entity_Name)
                    p_strSQLCount.Append("') ")

                    p_strSQLData.Append("select BENEF_NAME AS BN,BENEF.BENEF_LABEL,BENEF_COUNTRY,BENEF_BANK_NAME,BENEF_BANK_COUNTRY,BENEF_BIC_CODE,BENEF_RIB_TYPE,BENEF_RIB,BENEF_TOWN,BENEF_BANK_TOWN from BENEF where VPNAME='")
                    p_strSQLData.Append(ImplCPEntityName(Entity_Name, Nothing))
                    p_strSQLData.Append("'")
                    p_strSQLData.Append(" AND BENEF.VALIDTIERS = 1 and not BENEF_RIB Is Null and (TYPE=1 Or TYPE=3) ")
                    p_strSQLData.Append(l_str_BENEFAdvancedSearch.ToString())
                    p_strSQLData.Append(" and BENEF_NAME in ( SELECT BENEF_NAME FROM BENEFFIACCESS WHERE VPNAME = '")
                    p_strSQLData.Append(Entity_Name)
                    p_strSQLData.Append("') ")
                    p_strSQLData.Append(" ORDER BY BN ASC")
                End If

                If String.Compare(p_objValues.Item("TYPE").ToString, "BENEF_NAME") = 0 Then
                    p_strFunc = "top.Global.closeFrm();SetPayee();"
                Else
                    p_strFunc = "top.Global.closeFrm()"
                End If

            End If
        Catch ex As Exception
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[16019]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[16019]" & ex.Message)
            End If
        End Try
    End Sub


    Function ImplGetSelectPage(ByRef p_objValues As REQUESTDATA) As String

        Dim l_str_SelectPageResponse As StringBuilder = New StringBuilder("", 1024)
        Dim l_str_sqlData As StringBuilder = New StringBuilder("", 256)
        Dim l_str_SQLCount As StringBuilder = New StringBuilder("", 256)

        Dim l_obj_Conn As Connection = New Connection()
        Dim l_obj_Comm As Command = New Command()
        Dim l_obj_Rs As Recordset = Nothing
        Dim l_arr_TblValues As System.Array
        Dim l_int_Rows As Integer
        Dim l_int_MAXROWS As Integer
        Dim l_str_CUR_FUNC As String = ""

        ImplGetSelectPage = ""

        Try

            'Init
            If Not p_objValues.ContainsKey("WORD") Then
                p_objValues.Add("WORD", "")
            End If
            If Not p_objValues.ContainsKey("agsearch") Then
                p_objValues.Add("agsearch", "")
            End If
            If Not p_objValues.ContainsKey("GRP") Then
                p_objValues.Add("GRP", "")
            End If
            If Not p_objValues.ContainsKey("benef") Then
                p_objValues.Add("benef", "")
            End If
            If Not p_objValues.ContainsKey("acct") Then
                p_objValues.Add("acct", "")
            End If
            If Not p_objValues.ContainsKey("PG_CUR") Then
                p_objValues.Add("PG_CUR", "")
            End If
            If Not p_objValues.ContainsKey("OPENER_FORM_NAME") Then
                p_objValues.Add("OPENER_FORM_NAME", "")
            End If

            If p_objValues.Item("WORD") Is Nothing Then
                p_objValues.Item("WORD") = ""
            End If
            If p_objValues.Item("agsearch") Is Nothing Then
                p_objValues.Item("agsearch") = ""
            End If
            If p_objValues.Item("GRP") Is Nothing Then
                p_objValues.Item("GRP") = ""
            End If
            If p_objValues.Item("benef") Is Nothing Then
                p_objValues.Item("benef") = ""
            End If
            If p_objValues.Item("acct") Is Nothing Then
                p_objValues.Item("acct") = ""
            End If
            If p_objValues.Item("PG_CUR") Is Nothing Then
                p_objValues.Item("PG_CUR") = ""
            End If
            If p_objValues.Item("OPENER_FORM_NAME") Is Nothing Then
                p_objValues.Item("OPENER_FORM_NAME") = ""
            End If

            l_int_MAXROWS = 20

            'M.C05-03415 - Résultat incohérent dans la recherche d'un virement par word = * 
            If String.Compare(p_objValues.Item("WORD").ToString, "*") = 0 Then
                p_objValues.Item("WORD") = ""
            End If

            InitCommand(l_obj_Comm, True)

            l_obj_Conn.CursorLocation = CursorLocationEnum.adUseClient

            'Open the database
            l_obj_Conn.Open(Dsn_Fi)
            InitConnection(l_obj_Conn)

            l_obj_Comm.ActiveConnection = l_obj_Conn

            'Format request
            m_FormatSqlRequest(l_str_SQLCount, l_str_sqlData, p_objValues, l_str_CUR_FUNC, l_obj_Comm)

            l_str_SelectPageResponse.Append(GetPagination(p_objValues.Item("PG_CUR").ToString, l_int_MAXROWS.ToString, l_str_SQLCount.ToString, l_obj_Comm))

            l_obj_Comm.CommandText = l_str_sqlData.ToString

            'DISPLAY PART
            l_obj_Rs = l_obj_Comm.Execute()

            If Not l_obj_Rs.EOF Then

                If Not p_objValues.Item("PG_CUR").ToString = "" Then
                    l_obj_Rs.Move((CInt(p_objValues.Item("PG_CUR").ToString) - 1) * l_int_MAXROWS)
                    l_arr_TblValues = l_obj_Rs.GetRows(l_int_MAXROWS)
                Else
                    l_arr_TblValues = l_obj_Rs.GetRows(l_int_MAXROWS)
                End If

                l_obj_Rs.Close()
                l_obj_Rs = Nothing

                l_str_SelectPageResponse.Append("<select>")

                For l_int_Rows = 0 To l_arr_TblValues.GetLength(1) - 1

                    If String.Compare(p_objValues.Item("TYPE").ToString, "CATEGTRANS") = 0 Then

                        l_str_SelectPageResponse.Append("<item id=""")
                        l_str_SelectPageResponse.Append(l_arr_TblValues.GetValue(0, l_int_Rows).ToString)
                        l_str_SelectPageResponse.Append("""><label><![CDATA[")
                        l_str_SelectPageResponse.Append(l_arr_TblValues.GetValue(1, l_int_Rows).ToString.Trim)
                        l_str_SelectPageResponse.Append("]]></label></item>")
                    ElseIf String.Compare(p_objValues.Item("TYPE").ToString, "OBX_ACCOUNT") = 0 Then
                        'RECORD I : ID
                        'RECORD J : LABEL
                        'RECORD K : DEVISE
                        l_str_SelectPageResponse.Append("<item id=""")
                        l_str_SelectPageResponse.Append(l_arr_TblValues.GetValue(0, l_int_Rows).ToString)
                        l_str_SelectPageResponse.Append(""">")
                        l_str_SelectPageResponse.Append("<label><![CDATA[")
                        l_str_SelectPageResponse.Append(l_arr_TblValues.GetValue(1, l_int_Rows).ToString.Trim)
                        l_str_SelectPageResponse.Append(" - (")
                        l_str_SelectPageResponse.Append(l_arr_TblValues.GetValue(0, l_int_Rows).ToString.Trim)
                        l_str_SelectPageResponse.Append(" ")
                        l_str_SelectPageResponse.Append(l_arr_TblValues.GetValue(2, l_int_Rows).ToString)
                        l_str_SelectPageResponse.Append(")]]></label>")
                        l_str_SelectPageResponse.Append("<codepaysagence><![CDATA[")
                        l_str_SelectPageResponse.Append(l_arr_TblValues.GetValue(3, l_int_Rows).ToString.Trim)
                        l_str_SelectPageResponse.Append("]]></codepaysagence>")
                        'Regul paiement 15/10/2009: Rajout CPAYSAGENCEDEVISE afin de ne pas avoir de pb de code paysagence simultané
                        l_str_SelectPageResponse.Append("<codepaysagencedevise><![CDATA[")
                        l_str_SelectPageResponse.Append(GetDeviseCodeFromCountryCode(l_arr_TblValues.GetValue(3, l_int_Rows).ToString.Trim))
                        l_str_SelectPageResponse.Append("]]></codepaysagencedevise>")
                        '-------------------------------------------------------
                        l_str_SelectPageResponse.Append("</item>")
                    ElseIf String.Compare(p_objValues.Item("TYPE").ToString, "BENEF_NAME") = 0 OrElse String.Compare(p_objValues.Item("TYPE").ToString, "PAYE") = 0 Then

                        l_str_SelectPageResponse.Append("<item bn=""1"" id=""")
                        l_str_SelectPageResponse.Append(XmlEncode(l_arr_TblValues.GetValue(0, l_int_Rows).ToString))
                        l_str_SelectPageResponse.Append(""">")
                        l_str_SelectPageResponse.Append("<label><![CDATA[")
                        l_str_SelectPageResponse.Append(l_arr_TblValues.GetValue(0, l_int_Rows).ToString.Trim)
                        l_str_SelectPageResponse.Append(" - ")
                        l_str_SelectPageResponse.Append(l_arr_TblValues.GetValue(1, l_int_Rows).ToString)
                        l_str_SelectPageResponse.Append("]]></label>")

                        'Regul paiement 15/10/2009: Rajout Code paysbenef_bank et paysbenef_bank afin d'afficher les informations
                        'du bénéficiaire au niveau des autocomplétes(Virement/Paiement/Opposition)
                        l_str_SelectPageResponse.Append("<FormatToolTipPay>")
                        l_str_SelectPageResponse.Append("<benef_country><![CDATA[")
                        l_str_SelectPageResponse.Append(GetCountryNameFromCountryCode(l_arr_TblValues.GetValue(2, l_int_Rows).ToString))
                        l_str_SelectPageResponse.Append("]]></benef_country>")
                        l_str_SelectPageResponse.Append("<benef_bank_name><![CDATA[")
                        l_str_SelectPageResponse.Append(l_arr_TblValues.GetValue(3, l_int_Rows).ToString)
                        l_str_SelectPageResponse.Append("]]></benef_bank_name>")
                        l_str_SelectPageResponse.Append("<benef_bank_country><![CDATA[")
                        l_str_SelectPageResponse.Append(GetCountryNameFromCountryCode(l_arr_TblValues.GetValue(4, l_int_Rows).ToString))
                        l_str_SelectPageResponse.Append("]]></benef_bank_country>")
                        l_str_SelectPageResponse.Append("<benef_bic_code><![CDATA[")
                        l_str_SelectPageResponse.Append(l_arr_TblValues.GetValue(5, l_int_Rows).ToString)
                        l_str_SelectPageResponse.Append("]]></benef_bic_code>")
                        l_str_SelectPageResponse.Append("<benef_rib_type>")
                        l_str_SelectPageResponse.Append(l_arr_TblValues.GetValue(6, l_int_Rows).ToString)
                        l_str_SelectPageResponse.Append("</benef_rib_type>")
                        l_str_SelectPageResponse.Append("<benef_rib><![CDATA[")
                        l_str_SelectPageResponse.Append(l_arr_TblValues.GetValue(7, l_int_Rows).ToString)
                        l_str_SelectPageResponse.Append("]]></benef_rib>")
                        l_str_SelectPageResponse.Append("<benef_town><![CDATA[")
                        l_str_SelectPageResponse.Append(l_arr_TblValues.GetValue(8, l_int_Rows).ToString)
                        l_str_SelectPageResponse.Append("]]></benef_town>")
                        l_str_SelectPageResponse.Append("<benef_bank_town><![CDATA[")
                        l_str_SelectPageResponse.Append(l_arr_TblValues.GetValue(9, l_int_Rows).ToString)
                        l_str_SelectPageResponse.Append("]]></benef_bank_town>")
                        l_str_SelectPageResponse.Append("</FormatToolTipPay>")
                        '-------------------------------------------------------------------------------------------

                        l_str_SelectPageResponse.Append("</item>")
                    End If
                Next
                l_str_SelectPageResponse.Append("</select>")
            Else
                l_obj_Rs.Close()
                l_obj_Rs = Nothing
            End If

            l_str_SelectPageResponse.Append("<pagesize>20</pagesize>")
            l_str_SelectPageResponse.Append("<word>")
            l_str_SelectPageResponse.Append(XmlEncode(p_objValues.Item("WORD").ToString))
            l_str_SelectPageResponse.Append("</word>")

            l_str_SelectPageResponse.Append("<agsearch>")
            l_str_SelectPageResponse.Append(XmlEncode(p_objValues.Item("agsearch").ToString))
            l_str_SelectPageResponse.Append("</agsearch>")

            l_str_SelectPageResponse.Append("<grp>")
            l_str_SelectPageResponse.Append(XmlEncode(p_objValues.Item("GRP").ToString))
            l_str_SelectPageResponse.Append("</grp>")
            l_str_SelectPageResponse.Append("<benef>")
            l_str_SelectPageResponse.Append(XmlEncode(p_objValues.Item("benef").ToString))
            l_str_SelectPageResponse.Append("</benef>")
            l_str_SelectPageResponse.Append("<acct>")
            l_str_SelectPageResponse.Append(XmlEncode(p_objValues.Item("acct").ToString))
            l_str_SelectPageResponse.Append("</acct>")
            ' for PAGINATION
            l_str_SelectPageResponse.Append("<func>")
            l_str_SelectPageResponse.Append(l_str_CUR_FUNC)
            l_str_SelectPageResponse.Append("</func>")
            l_str_SelectPageResponse.Append("<type>")
            l_str_SelectPageResponse.Append(XmlEncode(p_objValues.Item("TYPE").ToString))
            l_str_SelectPageResponse.Append("</type>")
            l_str_SelectPageResponse.Append("<openerformname>")
            l_str_SelectPageResponse.Append(XmlEncode(p_objValues.Item("OPENER_FORM_NAME").ToString))
            l_str_SelectPageResponse.Append("</openerformname>")

            l_obj_Comm = Nothing
            l_obj_Conn.Close()
            l_obj_Conn = Nothing
            l_str_sqlData = Nothing
            l_str_SQLCount = Nothing
            ImplGetSelectPage = l_str_SelectPageResponse.ToString

        Catch ex As Exception

            l_str_sqlData = Nothing
            l_str_SQLCount = Nothing
            l_str_SelectPageResponse = Nothing

            FreeDbContext(l_obj_Rs, l_obj_Comm, l_obj_Conn)
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[16018]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[16018]" & ex.Message)
            End If
        End Try
    End Function

    Private Sub m_SetHiddenValue(ByRef p_strValue As String, ByVal p_strDbField As String, ByRef p_strDateTime As String, Optional ByRef p_strRandomed As String = "")
        Dim l_obj_dat As DateTime
        Dim l_obj_Random As Random

        Try

            If String.Compare(p_strDbField, "DATE_TIME_CREAT") = 0 Then

                l_obj_dat = Nothing
                l_obj_dat = DateTime.Now()
                p_strDateTime = l_obj_dat.ToString("{\t\s \'yyyy-MM-dd HH:mm:ss\'}", DateTimeFormatInfo.InvariantInfo)
                p_strValue = String.Copy(p_strDateTime)
                l_obj_dat = Nothing

            ElseIf String.Compare(p_strDbField, "RANDOM") = 0 Then

                l_obj_Random = New Random()
                p_strRandomed = l_obj_Random.Next(l_obj_Random.GetHashCode() And Integer.MaxValue).ToString()
                p_strValue = String.Copy(p_strRandomed)
                l_obj_Random = Nothing

            ElseIf String.Compare(p_strDbField, "STATUS") = 0 Then

                p_strValue = "1"
            ElseIf String.Compare(p_strDbField, "VUNAME") = 0 Then

                p_strValue = User_Name
            ElseIf String.Compare(p_strDbField, "VPNAME") = 0 Then

                p_strValue = Entity_Name
            ElseIf String.Compare(p_strDbField, "FULLVUNAME") = 0 Then

                p_strValue = FullUser_Name
            ElseIf String.Compare(p_strDbField, "VIR_TYPE") = 0 Then

                p_strValue = "7"
            ElseIf String.Compare(p_strDbField, "REC_DATE") = 0 Then
                p_strValue = "{fn now()}"
            End If
        Catch ex As Exception
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[16023]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[16023]" & ex.Message)
            End If
        End Try
    End Sub

End Class
