Option Strict Off
Option Explicit On

imports System.Xml
Imports System.Text
Imports ZALDALIN.SERVEROBRLib

Partial Public Class ImplORDERPAY
    Inherits ZALDALIN.BASE
    '---------------------------------------------------------
    ' Ajoute  la valeur pour les labels
    '---
    ' Params:   p_oCmd - Command
    '           p_strXml - xml à renvoyer
    '           p_oField - Champ à étudier
    '---------------------------------------------------------
    Private Sub m_GetLabelValue(ByRef p_oCmd As ADODB.Command, ByRef p_strXml As System.Text.StringBuilder, ByRef p_oField As ADODB.Field)
        Dim l_strSQL As New System.Text.StringBuilder("", 512)
        Dim l_oRs As ADODB.Recordset = Nothing
        Dim l_oCon As ADODB.Connection
        Dim l_vaRecords As Object

        Try
            '-> Donneur d'ordre
            If String.Compare(p_oField.Name.ToUpper, "DONORDRE") = 0 Then
                l_strSQL.Append("SELECT NOM FROM ENTITE WHERE VPNAME = '")
                l_strSQL.Append(p_oField.Value.ToString.Replace("'", "''"))
                l_strSQL.Append("'")
                p_oCmd.CommandText = l_strSQL.ToString
                l_oRs = p_oCmd.Execute(l_vaRecords)
                If Not l_oRs.EOF Then
                    p_strXml.Append("<item name=""APPLICANT_LABEL""><![CDATA[")
                    p_strXml.Append(l_oRs.Fields("NOM").Value.ToString)
                    p_strXml.Append("]]></item>")
                End If
                '-> Payeur
            ElseIf String.Compare(p_oField.Name.ToUpper, "PAYEUR") = 0 Then
                l_strSQL.Append("SELECT NOM FROM ENTITE WHERE VPNAME = '")
                l_strSQL.Append(p_oField.Value.ToString.Replace("'", "''"))
                l_strSQL.Append("'")
                p_oCmd.CommandText = l_strSQL.ToString
                l_oRs = p_oCmd.Execute(l_vaRecords)
                If Not l_oRs.EOF Then
                    p_strXml.Append("<item name=""PAYOR_LABEL""><![CDATA[")
                    p_strXml.Append(l_oRs.Fields("NOM").Value.ToString)
                    p_strXml.Append("]]></item>")
                End If
                '-> Categorie Transaction
            ElseIf String.Compare(p_oField.Name.ToUpper, "IDCAT") = 0 Then
                l_strSQL.Append("SELECT LIBELLE FROM CAT_TRANS_PAY WHERE IDCAT = ")
                l_strSQL.Append(p_oField.Value.ToString)
                p_oCmd.CommandText = l_strSQL.ToString
                l_oRs = p_oCmd.Execute(l_vaRecords)
                If Not l_oRs.EOF Then
                    p_strXml.Append("<item name=""CATEGTRANS_LABEL""><![CDATA[")
                    p_strXml.Append(l_oRs.Fields("LIBELLE").Value.ToString)
                    p_strXml.Append("]]></item>")
                End If
                ' Compte depuis lequel le paiement est passé
            ElseIf String.Compare(p_oField.Name.ToUpper, "ACCT_FROM") = 0 Then
                l_strSQL.Append("select CPTE.COMPTE,CPTE.LIBELLE,DEVISE.TYPE_DEVISE from CPTE,DEVISE where CPTE.DEVISE=DEVISE.DEVISE AND CPTE.COMPTE = N'")
                l_strSQL.Append(p_oField.Value.ToString.Replace("'", "''"))
                l_strSQL.Append("'")
                p_oCmd.CommandText = l_strSQL.ToString
                l_oRs = p_oCmd.Execute(l_vaRecords)
                If Not l_oRs.EOF Then
                    p_strXml.Append("<item name=""OBX_ACCOUNT_LABEL""><![CDATA[")
                    p_strXml.Append(l_oRs.Fields("LIBELLE").Value.ToString.Trim)
                    p_strXml.Append(" - (")
                    p_strXml.Append(l_oRs.Fields("COMPTE").Value.ToString.Trim)
                    p_strXml.Append(" ")
                    p_strXml.Append(l_oRs.Fields("TYPE_DEVISE").Value.ToString)
                    p_strXml.Append(")")
                    p_strXml.Append("]]></item>")
                End If
                ' Bénéficiare
            ElseIf String.Compare(p_oField.Name.ToUpper, "BENEF_NAME") = 0 Then
                If CP_Type = 1 Then
                    l_strSQL.Append("select BENEF.BENEF_NAME,BENEF.BENEF_LABEL from BENEF where BENEF.BENEF_NAME = N'")
                    l_strSQL.Append(p_oField.Value.ToString.Replace("'", "''"))
                    l_strSQL.Append("' AND BENEF.VPNAME = '")
                    l_strSQL.Append(Entity_Name)
                    l_strSQL.Append("'")
                Else
                    l_strSQL.Append("select BENEF.BENEF_NAME,BENEF.BENEF_LABEL from BENEF where BENEF.BENEF_NAME = N'")
                    l_strSQL.Append(p_oField.Value.ToString.Replace("'", "''"))
                    l_strSQL.Append("' AND BENEF.VPNAME = '")
                    l_strSQL.Append(CP_Name)
                    l_strSQL.Append("'")
                End If
                p_oCmd.CommandText = l_strSQL.ToString
                l_oRs = p_oCmd.Execute(l_vaRecords)
                If Not l_oRs.EOF Then
                    p_strXml.Append("<item name=""BENEF_NAME_LABEL""><![CDATA[")
                    p_strXml.Append(l_oRs.Fields("BENEF_NAME").Value.ToString)
                    p_strXml.Append(" - ")
                    p_strXml.Append(l_oRs.Fields("BENEF_LABEL").Value.ToString)
                    p_strXml.Append("]]></item>")
                End If
            ElseIf String.Compare(p_oField.Name.ToUpper, "PAYE") = 0 Then
                If CP_Type = 1 Then
                    l_strSQL.Append("select BENEF.BENEF_NAME,BENEF.BENEF_LABEL from BENEF where BENEF.BENEF_NAME = N'")
                    l_strSQL.Append(p_oField.Value.ToString.Replace("'", "''"))
                    l_strSQL.Append("' AND BENEF.VPNAME = '")
                    l_strSQL.Append(Entity_Name)
                    l_strSQL.Append("'")
                Else
                    l_strSQL.Append("select BENEF.BENEF_NAME,BENEF.BENEF_LABEL from BENEF where BENEF.BENEF_NAME = N'")
                    l_strSQL.Append(p_oField.Value.ToString.Replace("'", "''"))
                    l_strSQL.Append("' AND BENEF.VPNAME = '")
                    l_strSQL.Append(CP_Name)
                    l_strSQL.Append("'")
                End If
                p_oCmd.CommandText = l_strSQL.ToString
                l_oRs = p_oCmd.Execute(l_vaRecords)
                If Not l_oRs.EOF Then
                    p_strXml.Append("<item name=""PAYE_LABEL""><![CDATA[")
                    p_strXml.Append(l_oRs.Fields("BENEF_NAME").Value.ToString)
                    p_strXml.Append(" - ")
                    p_strXml.Append(l_oRs.Fields("BENEF_LABEL").Value.ToString)
                    p_strXml.Append("]]></item>")
                End If
            End If

            l_oCon = Nothing
            FreeDbContext(l_oRs, CType(Nothing, ADODB.Command), l_oCon, 0)
            l_strSQL = Nothing
        Catch ex As Exception
            l_strSQL = Nothing
            l_oCon = Nothing
            FreeDbContext(l_oRs, CType(Nothing, ADODB.Command), l_oCon, 0)
            If Me.WriteStackTrace = False Then
                Me.WriteStackTrace = True
                Me.RaiseComException("[16024] " & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                Me.RaiseComException("[16024] " & ex.Message)
            End If
        End Try
    End Sub
    '---------------------------------------------------------------------------------------
    ' Nom: DisplayOrderPay
    ' Description : Affiche toutes les donnes d'un ordre de paiement
    '               
    ' Parametres :  - p_strIdVir : Id du paiement
    '               - p_strFileData: Fichier de description de l'ecran
    ' Retourne: La chaine XML représentant les données
    '---------------------------------------------------------------------------------------
    Public Function ImplDisplayOrderPay(ByVal p_strIdVir As String, ByVal p_strFileData As String) As String
        Dim l_strSQLQuery As New System.Text.StringBuilder("", 1024)
        Dim l_strXml As New System.Text.StringBuilder("", 1024)
        Dim l_strListFields As New System.Text.StringBuilder("", 512)
        Dim l_objDomDoc As New System.Xml.XmlDocument
        Dim l_lstNodes As System.Xml.XmlNodeList
        Dim l_oCon As New ADODB.Connection
        Dim l_oCmd As New ADODB.Command
        Dim l_oRs As ADODB.Recordset = Nothing
        Dim l_lngNbNodes As Integer
        Dim l_lngCounter As Integer
        Dim l_strFieldName As String
        Dim l_strTagName As String
        Dim l_Amount As New SERVEROBRLib.Currency
        Dim l_hshValue As New System.Collections.Hashtable(15)

        ImplDisplayOrderPay = ""

        Try
            ' Chargement de la structure
            l_objDomDoc.Load(p_strFileData)

            l_lstNodes = l_objDomDoc.SelectNodes("/page/tab/fields/f/db")

            ' Réccupére le nombre de noeud trouvés
            l_lngNbNodes = l_lstNodes.Count

            l_lngCounter = 1
            For Each l_Node As System.Xml.XmlNode In l_lstNodes
                l_strFieldName = l_Node.SelectSingleNode(".").InnerText
                l_strTagName = l_Node.SelectSingleNode("@input").InnerText
                l_hshValue.Add(l_strFieldName, l_strTagName)
                ' Construction de la requete en fonction de la structure
                l_strListFields.Append(l_strFieldName)
                If l_lngCounter < l_lngNbNodes Then
                    l_strListFields.Append(",")
                End If

                l_lngCounter = l_lngCounter + 1
            Next l_Node

            l_objDomDoc = Nothing
            l_lstNodes = Nothing

            ' Paramétrage de la commande
            InitCommand(l_oCmd, True)

            ' Ouverture de la connection
            l_oCon.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            l_oCon.Open(Dsn_Fi, , , -1)

            ' Initialisation de la connection
            InitConnection(l_oCon)

            l_oCmd.ActiveConnection = l_oCon

            l_strSQLQuery.Append("select ")
            l_strSQLQuery.Append(l_strListFields.ToString)
            l_strSQLQuery.Append(" from ORDERPAYDATA where idtrsvir = ")
            l_strSQLQuery.Append(CLng(p_strIdVir))
            l_oCmd.CommandText = l_strSQLQuery.ToString

            l_oRs = l_oCmd.Execute

            l_strXml.Append("<values>")
            l_strXml.Append("<val name=""CURRENCY""><![CDATA[")
            l_strXml.Append(l_Amount.GetIsoSmallHtmlList(GetThreadLocale))
            l_strXml.Append("]]></val>")

            If Not l_oRs.EOF Then
                l_lngCounter = 0

                Do While l_lngCounter <= l_oRs.Fields.Count - 1
                    l_strTagName = l_hshValue(l_oRs.Fields(l_lngCounter).Name.ToUpper).ToString
                    If Not String.IsNullOrEmpty(l_strTagName) Then
                        l_strXml.Append("<item name=""")
                        l_strXml.Append(l_strTagName)
                        l_strXml.Append("""><![CDATA[")

                        Select Case l_oRs.Fields(l_lngCounter).Type
                            Case ADODB.DataTypeEnum.adDBTimeStamp
                                If GetThreadLocale() = 1033 Then
                                    l_strXml.Append(CType(l_oRs.Fields(l_lngCounter).Value, Date).ToString("MM/dd/yyyy"))
                                Else
                                    l_strXml.Append(CType(l_oRs.Fields(l_lngCounter).Value, Date).ToString("dd/MM/yyyy"))
                                End If
                            Case Else
                                If l_oRs.Fields(l_lngCounter).Name = "AMOUNT" Then
                                    l_strXml.Append(FormatISOAmount(l_oRs.Fields("CURRENCY_AMOUNT").Value.ToString, Math.Round(AmountToDbl(l_oRs.Fields("AMOUNT").Value.ToString), 3)))
                                Else
                                    l_strXml.Append(l_oRs.Fields(l_lngCounter).Value.ToString)
                                End If
                        End Select
                        l_strXml.Append("]]></item>")

                        m_GetLabelValue(l_oCmd, l_strXml, l_oRs.Fields(l_lngCounter))
                    End If
                    l_lngCounter = l_lngCounter + 1
                Loop
            End If
            l_strXml.Append("</values>")

            l_oRs.Close()
            l_oRs = Nothing
            l_oCmd = Nothing
            l_oCon.Close()
            l_oCon = Nothing
            l_Amount = Nothing
            l_hshValue = Nothing
            ImplDisplayOrderPay = l_strXml.ToString
        Catch ex As Exception
            l_objDomDoc = Nothing
            l_lstNodes = Nothing
            l_Amount = Nothing
            l_Amount = Nothing
            l_hshValue = Nothing
            FreeDbContext(l_oRs, l_oCmd, l_oCon, 0)
            If Me.WriteStackTrace = False Then
                Me.WriteStackTrace = True
                Me.RaiseComException("[16023]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                Me.RaiseComException("[16023]" & ex.Message)
            End If
        End Try
    End Function
    '--------------------------------------------------------------
    ' Créer une facture 
    '--------------------------------------------------------------
    Private Sub m_CreateFact(ByRef p_objValues As REQUESTDATA, ByRef p_oCmd As ADODB.Command, ByVal p_lngIdVir As Long)
        Dim l_strSQL As New System.Text.StringBuilder("", 1024)
        Dim i As Integer
        Dim l_strIndice As String
        Dim l_strValue As String

        Try
            l_strSQL.Append("delete from ORDERPAYFACT where IDTRSVIR=")
            l_strSQL.Append(p_lngIdVir)
            p_oCmd.CommandText = l_strSQL.ToString
            l_strSQL.Remove(0, l_strSQL.Length)
            p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

            For i = 1 To p_objValues.Item("NBFACTURE").ToString
                l_strSQL.Append("insert into ORDERPAYFACT (IDTRSVIR,NUMLIGFACT,VUNAME,VPNAME,TYPE,LIBELLE,SIGNE,REFINTERNE,REFBENEF,DATESAIS,MONTANTPAYE,MONTANTFACTURE,JUSTIFICATION,TYPE_XML,TYPEPAYE_XML,ADD_INFO) values (")
                l_strSQL.Append(p_lngIdVir)
                l_strSQL.Append("," & i & ",'")
                l_strSQL.Append(Me.User_Name)
                l_strSQL.Append("','")
                l_strSQL.Append(Me.Entity_Name)
                l_strSQL.Append("',")
                l_strIndice = "TYPEINVOICE_" & i.ToString
                If p_objValues.Item(l_strIndice) Is Nothing Then
                    l_strValue = "0"
                Else
                    l_strValue = p_objValues.Item(l_strIndice).ToString
                End If
                l_strSQL.Append(CInt(l_strValue))
                l_strSQL.Append(",N'")
                l_strIndice = "FACTTEXTELIBRE_" & i.ToString
                If p_objValues.Item(l_strIndice) Is Nothing Then
                    l_strValue = ""
                Else
                    l_strValue = p_objValues.Item(l_strIndice).ToString
                End If
                l_strSQL.Append(l_strValue.Replace("'", "''"))
                l_strSQL.Append("',")
                l_strIndice = "SIGNE_" & i.ToString
                If p_objValues.Item(l_strIndice) Is Nothing Then
                    l_strValue = "0"
                Else
                    l_strValue = p_objValues.Item(l_strIndice).ToString
                End If
                l_strSQL.Append(CInt(l_strValue))
                l_strSQL.Append(",N'")
                l_strIndice = "REFINTERNE_" & i.ToString
                If p_objValues.Item(l_strIndice) Is Nothing Then
                    l_strValue = ""
                Else
                    l_strValue = p_objValues.Item(l_strIndice).ToString
                End If
                l_strSQL.Append(l_strValue.Replace("'", "''"))
                l_strSQL.Append("',N'")
                l_strIndice = "REFBENEF_" & i.ToString
                If p_objValues.Item(l_strIndice) Is Nothing Then
                    l_strValue = ""
                Else
                    l_strValue = p_objValues.Item(l_strIndice).ToString
                End If
                l_strSQL.Append(l_strValue.Replace("'", "''"))
                l_strSQL.Append("',")
                l_strIndice = "DATEFACT_" & i.ToString
                l_strValue = p_objValues.Item(l_strIndice).ToString
                l_strValue = CStrToDate(l_strValue, GetThreadLocale, "/"c).ToString("MM/dd/yyyy")
                FormatValue(l_strValue, "DATE")
                l_strSQL.Append(l_strValue)
                l_strSQL.Append(",")
                l_strIndice = "MONTANTPAYE_" & i.ToString
                l_strValue = p_objValues.Item(l_strIndice).ToString
                l_strValue = AmountToSql(l_strValue)
                l_strSQL.Append(l_strValue)
                l_strSQL.Append(",")
                l_strSQL.Append("0,0,'") 'Justification dès que FA

                l_strIndice = "TYPEXMLINVOICE_" & i.ToString
                If p_objValues.Item(l_strIndice) Is Nothing Then
                    l_strValue = ""
                Else
                    l_strValue = p_objValues.Item(l_strIndice).ToString
                End If
                l_strSQL.Append(l_strValue.Replace("'", "''"))

                l_strSQL.Append("',N'")
                l_strIndice = "TYPEXMLPAYEEINVOICE_" & i.ToString
                If p_objValues.Item(l_strIndice) Is Nothing Then
                    l_strValue = ""
                Else
                    l_strValue = p_objValues.Item(l_strIndice).ToString
                End If
                l_strSQL.Append(l_strValue.Replace("'", "''"))

                l_strSQL.Append("',N'")
                l_strIndice = "ADDINFO_" & i.ToString
                If p_objValues.Item(l_strIndice) Is Nothing Then
                    l_strValue = ""
                Else
                    l_strValue = p_objValues.Item(l_strIndice).ToString
                End If
                l_strSQL.Append(l_strValue.Replace("'", "''"))

                l_strSQL.Append("')")

                p_oCmd.CommandText = l_strSQL.ToString
                l_strSQL.Remove(0, l_strSQL.Length)
                p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
            Next
            l_strSQL = Nothing
        Catch ex As Exception
            l_strSQL = Nothing
            If Me.WriteStackTrace = False Then
                Me.WriteStackTrace = True
                Me.RaiseComException("[16025]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                Me.RaiseComException("[16025]" & ex.Message)
            End If
        End Try
    End Sub
    '---------------------------------------------------------------------------------------
    ' Nom: CreateOrderPay
    ' Date: 25/04/03
    ' Description : Création d'un ordre de paiement
    '               
    ' Parametres : - p_objValues: Tableau de valeur reçues du client
    '            :   champ/valeur
    '               - p_strFileData: Fichier de description de l'ecran
    '---------------------------------------------------------------------------------------
    Public Function ImplCreateOrderPay(ByRef p_objValues As REQUESTDATA, ByVal p_strFileData As String) As String
        Dim l_strXml As New System.Text.StringBuilder("", 512)
        Dim l_strSQLString As New System.Text.StringBuilder("", 1024)
        Dim l_strListFields As New System.Text.StringBuilder("", 512)
        Dim l_strListValues As New System.Text.StringBuilder("", 512)
        Dim l_strRequestType As String
        Dim l_strFieldType As String
        Dim l_strRptField As String
        Dim l_strFieldName As String
        Dim l_strRptGroup As String
        Dim l_strValue As String
        Dim l_strGroupInput As String
        Dim l_objDomDoc As New System.Xml.XmlDocument
        Dim l_lstNodes As System.Xml.XmlNodeList
        Dim l_oCon As New ADODB.Connection
        Dim l_oCmd As New ADODB.Command
        Dim l_oRs As ADODB.Recordset = Nothing
        Dim l_lngNbNodes As Integer
        Dim l_lngCounter As Integer
        Dim l_lngIdVir As Long
        Dim l_lngTransact As Integer = 0
        Dim l_strGetCreateDate As String
        Dim l_strRandom As String
        Dim l_dtDate As Date

        ImplCreateOrderPay = ""
        Try
            l_strXml.Append("<rpt>")

            l_objDomDoc.Load(p_strFileData)

            l_lstNodes = l_objDomDoc.SelectNodes("/page/tab/fields/f/db")

            ' Réccupére le nombre de noeud trouvés
            l_lngNbNodes = l_lstNodes.Count

            l_lngCounter = 1
            l_strGetCreateDate = ""
            l_strRandom = ""

            For Each l_Node As System.Xml.XmlNode In l_lstNodes
                l_strRequestType = l_Node.SelectSingleNode("@input").InnerText
                l_strFieldType = l_Node.SelectSingleNode("@type").InnerText
                l_strRptField = l_Node.SelectSingleNode("@rpt").InnerText
                l_strFieldName = l_Node.SelectSingleNode(".").InnerText
                l_strGroupInput = l_Node.SelectSingleNode("./../@v").InnerText
                l_strRptGroup = l_Node.SelectSingleNode("./../@rpt").InnerText
                Dim l_strGroupName As String = l_Node.SelectSingleNode("./../@pk").InnerText
                l_strValue = ""

                ' Si pas de clé, alors c'est un champ que l'on enregistre pas
                If String.Compare(l_strGroupName, "0") = 0 Then

                    If String.Compare(l_strGroupInput, "0") = 0 Then
                        ' S'il est caché, alors nous prenons pas la valeur provenant
                        ' du client, mais une valeur que nous calculons
                        Me.m_SetHiddenValue(l_strValue, l_strFieldName, l_strGetCreateDate, l_strRandom)
                    Else
                        ' Récupération de la valeur
                        If p_objValues.Item(l_strRequestType) Is Nothing Then
                            p_objValues.Item(l_strRequestType) = ""
                        End If

                        l_strValue = p_objValues.Item(l_strRequestType).ToString
                        If String.Compare(l_strFieldType, "DATE") = 0 Then
                            l_dtDate = CStrToDate(l_strValue, GetThreadLocale, "/"c)
                            l_strValue = l_dtDate.ToString("MM/dd/yyyy")
                        End If
                    End If

                    ' Recopie dans la requete si ca concerne l'OF
                    If String.Compare(l_strFieldName, "DATE_TIME_CREAT") <> 0 AndAlso _
                        String.Compare(l_strFieldName, "REC_DATE") <> 0 Then

                        '-> Si la valeur doit se trouver passé au rapport
                        If String.Compare(l_strRptGroup, "1") = 0 Then
                            l_strXml.Append("<item i=""")
                            l_strXml.Append(l_strRptField)
                            l_strXml.Append("""><![CDATA[")
                            l_strXml.Append(p_objValues.Item(l_strRptField).ToString)
                            l_strXml.Append("]]></item>")
                        End If
                        ' Préparation de la valeur pour la base de données
                        Me.FormatValue(l_strValue, l_strFieldType)
                    End If

                    ' Construction de la requete
                    l_strListFields.Append(l_strFieldName)
                    ' Ajoute une virgule si ou en cours de chaine mais
                    ' pas à la fin
                    If l_lngCounter < l_lngNbNodes Then
                        l_strListFields.Append(",")
                    End If

                    l_strListValues.Append(l_strValue)
                    ' Ajoute une virgule si ou en cours de chaine mais
                    ' pas à la fin
                    If l_lngCounter < l_lngNbNodes Then
                        l_strListValues.Append(",")
                    End If
                End If

                l_lngCounter = l_lngCounter + 1
            Next l_Node

            l_objDomDoc = Nothing
            l_lstNodes = Nothing

            ' Paramétrage de la commande
            InitCommand(l_oCmd, True)

            ' Ouverture de la connection
            l_oCon.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            l_oCon.Open(Dsn_Fi, , , -1)

            ' Initialisation de la connection
            InitConnection(l_oCon)

            l_oCmd.ActiveConnection = l_oCon

            l_lngTransact = l_oCon.BeginTrans()

            l_strSQLString.Append("INSERT INTO ORDERPAYDATA (")
            l_strSQLString.Append(l_strListFields.ToString)
            l_strSQLString.Append(") VALUES (")
            l_strSQLString.Append(l_strListValues.ToString)
            l_strSQLString.Append(")")
            l_oCmd.CommandText = l_strSQLString.ToString
            l_strSQLString.Remove(0, l_strSQLString.Length)
            l_oCmd.Execute()
            l_strSQLString.Append("select IDTRSVIR,DATE_TIME_CREAT from ORDERPAYDATA where RANDOM = ")
            l_strSQLString.Append(l_strRandom)
            l_strSQLString.Append(" AND DATE_TIME_CREAT = ")
            l_strSQLString.Append(l_strGetCreateDate.ToString)
            l_oCmd.CommandText = l_strSQLString.ToString

            l_oRs = l_oCmd.Execute()
            l_lngIdVir = l_oRs.Fields("IDTRSVIR").Value

            ' Récupération de la date de création
            If GetThreadLocale() = 1033 Then
                l_dtDate = l_oRs.Fields("DATE_TIME_CREAT").Value
                l_strGetCreateDate = l_dtDate.ToString("MM/dd/yyyy HH:mm:ss")
            Else
                l_dtDate = l_oRs.Fields("DATE_TIME_CREAT").Value
                l_strGetCreateDate = l_dtDate.ToString("dd/MM/yyyy HH:mm:ss")
            End If

            l_oRs.Close()
            l_oRs = Nothing

            ' Paramètres du rapport
            l_strXml.Append("<item i=""IDTRS""><![CDATA[")
            l_strXml.Append(l_lngIdVir)
            l_strXml.Append("]]></item>")
            l_strXml.Append("<item i=""DATE_TIME_CREAT""><![CDATA[")
            l_strXml.Append(l_strGetCreateDate)
            l_strXml.Append("]]></item>")

            ' Ajoute la transaction dans la table STATUS
            Me.UpdateTableStatus(l_oCmd, _
                                    l_lngIdVir.ToString, _
                                    "1", _
                                    Me.User_Name, _
                                    Me.FullUser_Name, _
                                    p_objValues.Item("OBX_ACCOUNT").ToString, _
                                    p_objValues.Item("AMOUNT").ToString, _
                                    p_objValues.Item("CURRENCY").ToString, _
                                    p_objValues.Item("OP_DATE").ToString, _
                                    "", _
                                    "ORDERPAYSTATUS", _
                                    "")
            ' Facture
            If Not String.IsNullOrEmpty(p_objValues.Item("NBFACTURE").ToString) Then Call Me.m_CreateFact(p_objValues, l_oCmd, l_lngIdVir)

            l_oCon.CommitTrans()

            l_oCmd = Nothing
            l_oCon.Close()
            l_oCon = Nothing

            l_strXml.Append("</rpt>")
            ImplCreateOrderPay = l_strXml.ToString
        Catch ex As Exception
            l_objDomDoc = Nothing
            l_lstNodes = Nothing
            FreeDbContext(l_oRs, l_oCmd, l_oCon, l_lngTransact)
            If Me.WriteStackTrace = False Then
                Me.WriteStackTrace = True
                Me.RaiseComException("[16020]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                Me.RaiseComException("[16020]" & ex.Message)
            End If
        End Try
    End Function
End Class
