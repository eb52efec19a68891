Imports System.Text
Imports System.IO
Imports ADODB
Imports DTSCOMMONPAY


Partial Public Class ImplIMP
    Inherits BASE


    'Début modif le 05/01/2009 - BMO-081212
    '********************************************************************************************
    '* Cette fonction a pour but de contrôler les données du bénéficiaire et de déterminer
    '* s'il doit être créé ou mis à jour.
    '*
    '* Paramètres en entrée
    '* .oHashBenefValue : HashTable contenant les données du bénéficiaire
    '* .hwdRptRejectFile : StreamWriter
    '* .intI : Indice du tableau
    '* .iConvRIB : Indicateur de conversion du RIB : 0=non, 1=oui
    '* .oCmd : ADODB.Command
    '*
    '* Paramètres en sortie
    '* .iMode : Mode du bénéficiaire : 1=création, 2=mise à jour
    '* .iNbOfRej : Nb du nbre de rejet à retourner
    '* .iIbanMod : Indicateur de conversion en IBAN
    '* .strOldCpte : Ancien compte du bénéficiaire
    '*
    '* Valeur de retour
    '* True si pas d'erreur sinon False
    '*
    '* Date   : 04/02/2003
    '********************************************************************************************
    Private Function m_CtrlBenef(ByRef p_oHashBenefValue As System.Collections.Hashtable, _
                    ByRef p_hwdRptRejectFile As StreamWriter, _
                    ByVal p_intI As Integer, ByVal p_iConvRIB As Integer, ByRef p_oCmd As ADODB.Command,
                    ByRef p_iMode As Integer, ByRef p_iNbOfRej As Integer,
                    ByRef p_iIbanMod As Integer, ByRef p_strOldCpte As String) As Boolean

        Dim l_sbSql As New StringBuilder("", 256)
        Dim l_rsSearch As ADODB.Recordset = Nothing
        Dim l_strElement As String
        Dim l_blnRet As Boolean

        l_blnRet = False

        Try

            'Contrôle du mode de paiement
            l_strElement = p_oHashBenefValue.Item("TYPE").ToString
            If Not String.IsNullOrEmpty(l_strElement) Then
                Select Case l_strElement
                    Case "CREDIT"
                        p_oHashBenefValue.Item("TYPE") = "1"
                    Case "DEBIT"
                        p_oHashBenefValue.Item("TYPE") = "2"
                    Case "CREDIT AND DEBIT"
                        p_oHashBenefValue.Item("TYPE") = "3"
                    Case Else
                        Call m_BenefRptRej(p_oHashBenefValue, p_hwdRptRejectFile, _
                            p_intI, "IDS_PAY_TYPE_TIERS_IN", "", p_iNbOfRej)
                        GoTo ExitFunction
                End Select
            Else
                'Par défaut, le code est 3
                p_oHashBenefValue.Item("TYPE") = "3"
            End If

            'Contrôle de la nature du tiers
            l_strElement = p_oHashBenefValue.Item("BENEF_BODYTYPE").ToString
            If Not String.IsNullOrEmpty(l_strElement) Then
                If String.Compare(p_oHashBenefValue.Item("BENEF_BODYTYPE").ToString, "1") = 0 OrElse String.Compare(p_oHashBenefValue.Item("BENEF_BODYTYPE").ToString, "2") = 0 Then
                Else
                    Call m_BenefRptRej(p_oHashBenefValue, p_hwdRptRejectFile, _
                           p_intI, "IDS_PAY_BODYTYPE_TIERS_IN", "", p_iNbOfRej)
                    GoTo ExitFunction
                End If
            Else
                'Par défaut, le code est 2
                p_oHashBenefValue.Item("BENEF_BODYTYPE") = "2"
            End If

            'Contrôle du code du bénéficiaire
            l_strElement = p_oHashBenefValue.Item("BENEF_NAME").ToString
            If Not String.IsNullOrEmpty(l_strElement) Then
                If l_strElement.Length > 35 Then
                    Call m_BenefRptRej(p_oHashBenefValue, p_hwdRptRejectFile, _
                       p_intI, "IDS_LONGUEUR_CODEI", "", p_iNbOfRej)
                    GoTo ExitFunction
                End If
            Else
                Call m_BenefRptRej(p_oHashBenefValue, p_hwdRptRejectFile, _
                   p_intI, "IDS_CODE_DU_BENE", "", p_iNbOfRej)
                GoTo ExitFunction
            End If

            'Contrôle du nom du bénéficiaire
            l_strElement = p_oHashBenefValue.Item("BENEF_LABEL").ToString
            If Not String.IsNullOrEmpty(l_strElement) Then
                If l_strElement.Length > 140 Then
                    Call m_BenefRptRej(p_oHashBenefValue, p_hwdRptRejectFile, _
                       p_intI, "IDS_LONGUEUR_NO", "", p_iNbOfRej)
                    GoTo ExitFunction
                End If
            Else
                Call m_BenefRptRej(p_oHashBenefValue, p_hwdRptRejectFile, _
                   p_intI, "IDS_NOM_DU_BENE", "", p_iNbOfRej)
                GoTo ExitFunction
            End If

            'Contrôle de la longueur de l'id_national
            l_strElement = p_oHashBenefValue.Item("ID_NATIONAL").ToString
            If l_strElement.Length > 35 Then
                Call m_BenefRptRej(p_oHashBenefValue, p_hwdRptRejectFile, _
                    p_intI, "IDS_LONGUEUR_ID", "", p_iNbOfRej)
                GoTo ExitFunction
            End If

            '*** Gestion autre identifiant du bénéficiaire ***
            l_strElement = p_oHashBenefValue.Item("BENEF_ID_OTHER_TYPE").ToString
            If Not String.IsNullOrEmpty(l_strElement) Then
                Select Case l_strElement
                    Case ""
                        p_oHashBenefValue.Item("BENEF_ID_OTHER_TYPE") = "0"
                    Case "BE"
                        p_oHashBenefValue.Item("BENEF_ID_OTHER_TYPE") = "1"
                    Case "DUNS"
                        p_oHashBenefValue.Item("BENEF_ID_OTHER_TYPE") = "2"
                    Case "GB"
                        p_oHashBenefValue.Item("BENEF_ID_OTHER_TYPE") = "3"
                    Case "ISO"
                        p_oHashBenefValue.Item("BENEF_ID_OTHER_TYPE") = "4"
                    Case "SIREN"
                        p_oHashBenefValue.Item("BENEF_ID_OTHER_TYPE") = "5"
                    Case "ZZZ"
                        p_oHashBenefValue.Item("BENEF_ID_OTHER_TYPE") = "6"
                    Case "NIF"
                        p_oHashBenefValue.Item("BENEF_ID_OTHER_TYPE") = "7"
                    Case "ABA"
                        p_oHashBenefValue.Item("BENEF_ID_OTHER_TYPE") = "8"
                    Case "CHIPS"
                        p_oHashBenefValue.Item("BENEF_ID_OTHER_TYPE") = "9"
                    Case "CHAPS"
                        p_oHashBenefValue.Item("BENEF_ID_OTHER_TYPE") = "10"
                    Case "OTHER"
                        p_oHashBenefValue.Item("BENEF_ID_OTHER_TYPE") = "11"
                    Case "SIA" '27/03/2014
                        p_oHashBenefValue.Item("BENEF_ID_OTHER_TYPE") = "15"
                    Case "ABI"
                        p_oHashBenefValue.Item("BENEF_ID_OTHER_TYPE") = "16"
                    Case "MATRICOLA"
                        p_oHashBenefValue.Item("BENEF_ID_OTHER_TYPE") = "17"
                    Case "CODFISCALE"
                        p_oHashBenefValue.Item("BENEF_ID_OTHER_TYPE") = "18"
                    Case "CODCLIENTE"
                        p_oHashBenefValue.Item("BENEF_ID_OTHER_TYPE") = "19"
                    Case "CODFORNITORE"
                        p_oHashBenefValue.Item("BENEF_ID_OTHER_TYPE") = "20"
                    Case "NIE"
                        p_oHashBenefValue.Item("BENEF_ID_OTHER_TYPE") = "21"
                    Case "BEI" '22/07/2019
                        p_oHashBenefValue.Item("BENEF_ID_OTHER_TYPE") = "35"
                    Case "IBEI" '22/07/2019
                        p_oHashBenefValue.Item("BENEF_ID_OTHER_TYPE") = "36"
                    Case "CUC" '27/04/2020
                        p_oHashBenefValue.Item("BENEF_ID_OTHER_TYPE") = "47"
                    Case "VATNUMBER" '06/04/2022
                        p_oHashBenefValue.Item("BENEF_ID_OTHER_TYPE") = "48"  '31/05/2022
                    Case "TAXCODE" '06/04/2022
                        p_oHashBenefValue.Item("BENEF_ID_OTHER_TYPE") = "49"  '31/05/2022
                    Case Else
                        Call m_BenefRptRej(p_oHashBenefValue, p_hwdRptRejectFile, _
                               p_intI, "IDS_TYPE_AUTRE_I", "", p_iNbOfRej)
                        GoTo ExitFunction
                End Select
            Else
                'Par défaut, c'est égal à 0
                p_oHashBenefValue.Item("BENEF_ID_OTHER_TYPE") = "0"
            End If

            If Not String.IsNullOrEmpty(p_oHashBenefValue.Item("BENEF_ID_OTHER_TYPE").ToString) And String.Compare(p_oHashBenefValue.Item("BENEF_ID_OTHER_TYPE").ToString, "0") <> 0 Then
                'Contrôle de l'autre identifiant du bénéficiaire
                l_strElement = p_oHashBenefValue.Item("BENEF_ID_OTHER").ToString
                If String.IsNullOrEmpty(l_strElement) Then
                    Call m_BenefRptRej(p_oHashBenefValue, p_hwdRptRejectFile, _
                       p_intI, "IDS_AUTRE_IDENTIF", "", p_iNbOfRej)
                    GoTo ExitFunction
                ElseIf l_strElement.Length > 35 Then
                    Call m_BenefRptRej(p_oHashBenefValue, p_hwdRptRejectFile, _
                       p_intI, "IDS_LONGUEUR_AU", "", p_iNbOfRej)
                    GoTo ExitFunction
                End If
            End If

            'Contrôle de l'adresse du bénéficiaire
            l_strElement = p_oHashBenefValue.Item("BENEF_ADDRESS").ToString
            If l_strElement.Length > 70 Then
                Call m_BenefRptRej(p_oHashBenefValue, p_hwdRptRejectFile, _
                   p_intI, "IDS_LONGUEUR_AD", "", p_iNbOfRej)
                GoTo ExitFunction
            End If

            'Contrôle du code postal du bénéficiaire
            l_strElement = p_oHashBenefValue.Item("BENEF_POST_CODE").ToString
            If l_strElement.Length > 9 Then
                Call m_BenefRptRej(p_oHashBenefValue, p_hwdRptRejectFile, _
                   p_intI, "IDS_LONGUEUR_CO", "", p_iNbOfRej)
                GoTo ExitFunction
            End If

            'Contrôle du code province du bénéficiaire
            l_strElement = p_oHashBenefValue.Item("BENEF_CODE_PROV").ToString
            If l_strElement.Length > 5 Then
                Call m_BenefRptRej(p_oHashBenefValue, p_hwdRptRejectFile, _
                   p_intI, "IDS_LONGUEUR_CP", "", p_iNbOfRej)
                GoTo ExitFunction
            End If

            'Contrôle de la ville du bénéficiaire
            l_strElement = p_oHashBenefValue.Item("BENEF_TOWN").ToString
            If l_strElement.Length > 35 Then
                Call m_BenefRptRej(p_oHashBenefValue, p_hwdRptRejectFile, _
                   p_intI, "IDS_LONGUEUR_VI", "", p_iNbOfRej)
                GoTo ExitFunction
            End If

            'Contrôle du state du bénéficiaire
            l_strElement = p_oHashBenefValue.Item("BENEF_STATE").ToString
            If l_strElement.Length > 35 Then
                Call m_BenefRptRej(p_oHashBenefValue, p_hwdRptRejectFile, _
                  p_intI, "IDS_LONGUEUR_ST%", "", p_iNbOfRej)
                GoTo ExitFunction
            End If

            'Contrôle du pays du bénéficiaire
            l_strElement = p_oHashBenefValue.Item("BENEF_COUNTRY").ToString
            If Not String.IsNullOrEmpty(l_strElement) Then
                If Not IsCountryCode(l_strElement) Then
                    Call m_BenefRptRej(p_oHashBenefValue, p_hwdRptRejectFile, _
                        p_intI, "IDS_CODE_PAYS_D", "", p_iNbOfRej)
                    GoTo ExitFunction
                End If
            End If

            'Contrôle de non résident
            l_strElement = p_oHashBenefValue.Item("BENEF_NON_RESIDENT").ToString
            If Not String.IsNullOrEmpty(l_strElement) Then
                If l_strElement <> "0" AndAlso l_strElement <> "1" Then
                    Call m_BenefRptRej(p_oHashBenefValue, p_hwdRptRejectFile, _
                        p_intI, "IDS_VALEUR_NONR", "", p_iNbOfRej)
                    GoTo ExitFunction
                End If
            Else
                'Par défaut la valeur est égale à 0
                p_oHashBenefValue.Item("BENEF_NON_RESIDENT") = "0"
            End If

            'Contrôle de l'interlocuteur
            l_strElement = p_oHashBenefValue.Item("BENEF_INTERLOCUTEUR").ToString
            If l_strElement.Length > 20 Then
                Call m_BenefRptRej(p_oHashBenefValue, p_hwdRptRejectFile, _
                   p_intI, "IDS_LONGUEUR_IN", "", p_iNbOfRej)
                GoTo ExitFunction
            End If

            'Contrôle du service du bénéficiaire
            l_strElement = p_oHashBenefValue.Item("BENEF_SERVICE").ToString
            If l_strElement.Length > 6 Then
                Call m_BenefRptRej(p_oHashBenefValue, p_hwdRptRejectFile, _
                   p_intI, "IDS_LONGUEUR_SE", "", p_iNbOfRej)
                GoTo ExitFunction
            End If

            'Contrôle du téléphone
            l_strElement = p_oHashBenefValue.Item("BENEF_TELEPHONE").ToString
            If l_strElement.Length > 20 Then
                Call m_BenefRptRej(p_oHashBenefValue, p_hwdRptRejectFile, _
                   p_intI, "IDS_LONGUEUR_TE", "", p_iNbOfRej)
                GoTo ExitFunction
            End If

            'Contrôle du fax
            l_strElement = p_oHashBenefValue.Item("BENEF_FAX").ToString
            If l_strElement.Length > 20 Then
                Call m_BenefRptRej(p_oHashBenefValue, p_hwdRptRejectFile, _
                   p_intI, "IDS_LONGUEUR_FA", "", p_iNbOfRej)
                GoTo ExitFunction
            End If

            'Contrôle de l'email
            l_strElement = p_oHashBenefValue.Item("BENEF_EMAIL").ToString
            If l_strElement.Length > 70 Then
                Call m_BenefRptRej(p_oHashBenefValue, p_hwdRptRejectFile, _
                   p_intI, "IDS_LONGUEUR_EM", "", p_iNbOfRej)
                GoTo ExitFunction
            End If

            'Contrôle propriétaire compte : 0=Non;1=Oui
            l_strElement = p_oHashBenefValue.Item("PROPRIO_COMPTE").ToString
            If Not String.IsNullOrEmpty(l_strElement) Then
                If l_strElement <> "0" AndAlso l_strElement <> "1" Then
                    Call m_BenefRptRej(p_oHashBenefValue, p_hwdRptRejectFile, _
                        p_intI, "IDS_VALEUR_ACCOUNTOWNER", "", p_iNbOfRej)
                    GoTo ExitFunction
                End If
            Else
                p_oHashBenefValue.Item("PROPRIO_COMPTE") = "1"
            End If

            'Contrôle du proprio compte
            l_strElement = p_oHashBenefValue.Item("NOM_PROPRIO").ToString
            If l_strElement.Length > 40 Then
                Call m_BenefRptRej(p_oHashBenefValue, p_hwdRptRejectFile, _
                   p_intI, "IDS_LONGUEUR_AON", "", p_iNbOfRej)
                GoTo ExitFunction
            End If

            'Contrôle de l'adresse du proprio compte
            l_strElement = p_oHashBenefValue.Item("ADDR_PROPRIO").ToString
            If l_strElement.Length > 40 Then
                Call m_BenefRptRej(p_oHashBenefValue, p_hwdRptRejectFile, _
                   p_intI, "IDS_LONGUEUR_AOA", "", p_iNbOfRej)
                GoTo ExitFunction
            End If

            'Contrôle du code postal proprio compte
            l_strElement = p_oHashBenefValue.Item("CP_PROPRIO").ToString
            If l_strElement.Length > 9 Then
                Call m_BenefRptRej(p_oHashBenefValue, p_hwdRptRejectFile, _
                   p_intI, "IDS_LONGUEUR_AOCP", "", p_iNbOfRej)
                GoTo ExitFunction
            End If

            'Contrôle de la ville proprio compte
            l_strElement = p_oHashBenefValue.Item("VILLE_PROPRIO").ToString
            If l_strElement.Length > 35 Then
                Call m_BenefRptRej(p_oHashBenefValue, p_hwdRptRejectFile, _
                   p_intI, "IDS_LONGUEUR_AOV", "", p_iNbOfRej)
                GoTo ExitFunction
            End If

            'Contrôle du numéro d'autorisation
            l_strElement = p_oHashBenefValue.Item("AUTH_NUMBER").ToString
            If l_strElement.Length > 35 Then
                Call m_BenefRptRej(p_oHashBenefValue, p_hwdRptRejectFile, _
                   p_intI, "IDS_LONGUEUR_AUN", "", p_iNbOfRej)
                GoTo ExitFunction
            End If

            'Contrôle du nom de la banque du bénéficiaire
            l_strElement = p_oHashBenefValue.Item("BENEF_BANK_NAME").ToString
            If l_strElement.Length > 35 Then
                Call m_BenefRptRej(p_oHashBenefValue, p_hwdRptRejectFile, _
                   p_intI, "IDS_LONGUEUR_NOM", "", p_iNbOfRej)
                GoTo ExitFunction
            End If

            '*** Gestion autre identifiant de la banque du bénéficiaire ***
            l_strElement = p_oHashBenefValue.Item("BANK_ID_OTHER_TYPE").ToString
            If Not String.IsNullOrEmpty(l_strElement) Then
                Select Case l_strElement
                    Case ""
                        p_oHashBenefValue.Item("BANK_ID_OTHER_TYPE") = "0"
                    Case "BE"
                        p_oHashBenefValue.Item("BANK_ID_OTHER_TYPE") = "1"
                    Case "DUNS"
                        p_oHashBenefValue.Item("BANK_ID_OTHER_TYPE") = "2"
                    Case "GB"
                        p_oHashBenefValue.Item("BANK_ID_OTHER_TYPE") = "3"
                    Case "ISO"
                        p_oHashBenefValue.Item("BANK_ID_OTHER_TYPE") = "4"
                    Case "SIREN"
                        p_oHashBenefValue.Item("BANK_ID_OTHER_TYPE") = "5"
                    Case "ZZZ"
                        p_oHashBenefValue.Item("BANK_ID_OTHER_TYPE") = "6"
                    Case "NIF"
                        p_oHashBenefValue.Item("BANK_ID_OTHER_TYPE") = "7"
                    Case "ABA"
                        p_oHashBenefValue.Item("BANK_ID_OTHER_TYPE") = "8"
                    Case "CHIPS"
                        p_oHashBenefValue.Item("BANK_ID_OTHER_TYPE") = "9"
                    Case "CHAPS"
                        p_oHashBenefValue.Item("BANK_ID_OTHER_TYPE") = "10"
                    Case "OTHER"
                        p_oHashBenefValue.Item("BANK_ID_OTHER_TYPE") = "11"
                        '13/06/2012
                    Case "BLZCODE"
                        p_oHashBenefValue.Item("BANK_ID_OTHER_TYPE") = "12"
                        '04/09/2012
                    Case "SORTCODE"
                        p_oHashBenefValue.Item("BANK_ID_OTHER_TYPE") = "13"
                    Case "NUMCLEARING"
                        '20121126 - BMO-121018 Ajout d'un code banque technique type NUMCLEARING (non contrôlé par le code partenaire)
                        p_oHashBenefValue.Item("BANK_ID_OTHER_TYPE") = "14"
                    Case "SIA" '27/03/2014
                        p_oHashBenefValue.Item("BANK_ID_OTHER_TYPE") = "15"
                    Case "ABI"
                        p_oHashBenefValue.Item("BANK_ID_OTHER_TYPE") = "16"
                    Case "MATRICOLA"
                        p_oHashBenefValue.Item("BANK_ID_OTHER_TYPE") = "17"
                    Case "CODFISCALE"
                        p_oHashBenefValue.Item("BANK_ID_OTHER_TYPE") = "18"
                    Case "CODCLIENTE"
                        p_oHashBenefValue.Item("BANK_ID_OTHER_TYPE") = "19"
                    Case "CODFORNITORE"
                        p_oHashBenefValue.Item("BANK_ID_OTHER_TYPE") = "20"
                    Case "NIE"
                        p_oHashBenefValue.Item("BANK_ID_OTHER_TYPE") = "21"
                    Case "FEDWIRE"
                        p_oHashBenefValue.Item("BANK_ID_OTHER_TYPE") = "22"
                    Case "CODBKFR"
                        p_oHashBenefValue.Item("BANK_ID_OTHER_TYPE") = "23"
                    Case "NUMCLEARINGSE"
                        p_oHashBenefValue.Item("BANK_ID_OTHER_TYPE") = "24"
                    Case "CODBKIT" '14/08/2018
                        p_oHashBenefValue.Item("BANK_ID_OTHER_TYPE") = "25"
                    Case "CODBKNO"
                        p_oHashBenefValue.Item("BANK_ID_OTHER_TYPE") = "26"
                    Case "CODBKFI"
                        p_oHashBenefValue.Item("BANK_ID_OTHER_TYPE") = "27"
                    Case "CODBKDK" '21/11/2018
                        p_oHashBenefValue.Item("BANK_ID_OTHER_TYPE") = "28"
                    Case "BLZCODEAT" '11/2018
                        p_oHashBenefValue.Item("BANK_ID_OTHER_TYPE") = "29"
                    Case "CODBKNL" '12/11/2019
                        p_oHashBenefValue.Item("BANK_ID_OTHER_TYPE") = "30"
                    Case "CODBKPT" '12/11/2019
                        p_oHashBenefValue.Item("BANK_ID_OTHER_TYPE") = "31"
                    Case "NUMCLEARINGPT" '12/11/2019
                        p_oHashBenefValue.Item("BANK_ID_OTHER_TYPE") = "32"
                    Case "CODBKES" '12/11/2019
                        p_oHashBenefValue.Item("BANK_ID_OTHER_TYPE") = "33"
                    Case "CODBKCN" '20/03/2020
                        p_oHashBenefValue.Item("BANK_ID_OTHER_TYPE") = "34"
                    Case "BSB" '26/03/2020
                        p_oHashBenefValue.Item("BANK_ID_OTHER_TYPE") = "37"
                    Case "CANPAYRTG" '26/04/2020
                        p_oHashBenefValue.Item("BANK_ID_OTHER_TYPE") = "38"
                    Case "HEBIC" '08/09/2021
                        p_oHashBenefValue.Item("BANK_ID_OTHER_TYPE") = "39"
                    Case "BKCDHK" '25/11/2021
                        p_oHashBenefValue.Item("BANK_ID_OTHER_TYPE") = "40"
                    Case "NSC" '25/04/2022
                        p_oHashBenefValue.Item("BANK_ID_OTHER_TYPE") = "41"
                    Case "IFCS" '25/04/2022
                        p_oHashBenefValue.Item("BANK_ID_OTHER_TYPE") = "42"
                    Case "NZBKCD" '25/04/2022
                        p_oHashBenefValue.Item("BANK_ID_OTHER_TYPE") = "43"
                    Case "KNR" '25/04/2022
                        p_oHashBenefValue.Item("BANK_ID_OTHER_TYPE") = "44"
                    Case "RUBKCD" '25/04/2022
                        p_oHashBenefValue.Item("BANK_ID_OTHER_TYPE") = "45"
                    Case "CHIPSUNID" '28/04/2022
                        p_oHashBenefValue.Item("BANK_ID_OTHER_TYPE") = "46"
                    Case "CHSIC" '15/12/2020
                        p_oHashBenefValue.Item("BANK_ID_OTHER_TYPE") = "60"
                    Case "GRBIC" '15/12/2020
                        p_oHashBenefValue.Item("BANK_ID_OTHER_TYPE") = "61"
                    Case "JPZGN" '15/12/2020
                        p_oHashBenefValue.Item("BANK_ID_OTHER_TYPE") = "62"
                    Case "PLKNR" '15/12/2020
                        p_oHashBenefValue.Item("BANK_ID_OTHER_TYPE") = "63"
                    Case "SGIBG" '15/12/2020
                        p_oHashBenefValue.Item("BANK_ID_OTHER_TYPE") = "64"
                    Case "TWNCC" '15/12/2020
                        p_oHashBenefValue.Item("BANK_ID_OTHER_TYPE") = "65"
                    Case "USPID" '15/12/2020
                        p_oHashBenefValue.Item("BANK_ID_OTHER_TYPE") = "66"
                    Case "ZANCC" '15/12/2020
                        p_oHashBenefValue.Item("BANK_ID_OTHER_TYPE") = "67"
                    Case Else
                        Call m_BenefRptRej(p_oHashBenefValue, p_hwdRptRejectFile, _
                               p_intI, "IDS_TYPE_AUTRE_ID", "", p_iNbOfRej)
                        GoTo ExitFunction
                End Select
            Else
                'Par défaut, c'est égal à 0
                p_oHashBenefValue.Item("BANK_ID_OTHER_TYPE") = "0"
            End If

            If Not String.IsNullOrEmpty(p_oHashBenefValue.Item("BANK_ID_OTHER_TYPE").ToString) And String.Compare(p_oHashBenefValue.Item("BANK_ID_OTHER_TYPE").ToString, "0") <> 0 Then
                'Contrôle de l'autre identifiant de la banque du bénéficiaire
                l_strElement = p_oHashBenefValue.Item("BANK_ID_OTHER").ToString
                If String.IsNullOrEmpty(l_strElement) Then
                    Call m_BenefRptRej(p_oHashBenefValue, p_hwdRptRejectFile, _
                       p_intI, "IDS_AUTRE_IDENTIFI", "", p_iNbOfRej)
                    GoTo ExitFunction
                ElseIf l_strElement.Length > 35 Then
                    Call m_BenefRptRej(p_oHashBenefValue, p_hwdRptRejectFile, _
                       p_intI, "IDS_LONGUEUR_AUT", "", p_iNbOfRej)
                    GoTo ExitFunction
                End If
            End If

            'Contrôle de l'adresse de la banque du bénéficiaire
            l_strElement = p_oHashBenefValue.Item("BENEF_BANK_ADDRESS").ToString
            If l_strElement.Length > 70 Then
                Call m_BenefRptRej(p_oHashBenefValue, p_hwdRptRejectFile, _
                   p_intI, "IDS_LONGUEUR_ADR", "", p_iNbOfRej)
                GoTo ExitFunction
            End If

            'Contrôle du code postal de la banque du bénéficiaire
            l_strElement = p_oHashBenefValue.Item("BENEF_BANK_POST_CO").ToString
            If l_strElement.Length > 9 Then
                Call m_BenefRptRej(p_oHashBenefValue, p_hwdRptRejectFile, _
                   p_intI, "IDS_LONGUEUR_COD", "", p_iNbOfRej)
                GoTo ExitFunction
            End If

            'Contrôle du code province de la banque du bénéficiaire
            l_strElement = p_oHashBenefValue.Item("BANK_CODE_PROV").ToString
            If l_strElement.Length > 5 Then
                Call m_BenefRptRej(p_oHashBenefValue, p_hwdRptRejectFile, _
                   p_intI, "IDS_LONGUEUR_CPR", "", p_iNbOfRej)
                GoTo ExitFunction
            End If

            'Contrôle de la ville de la banque du bénéficiaire
            l_strElement = p_oHashBenefValue.Item("BENEF_BANK_TOWN").ToString
            If l_strElement.Length > 35 Then
                Call m_BenefRptRej(p_oHashBenefValue, p_hwdRptRejectFile, _
                   p_intI, "IDS_LONGUEUR_VIL", "", p_iNbOfRej)
                GoTo ExitFunction
            End If

            'Contrôle du state de la banque du bénéficiaire
            l_strElement = p_oHashBenefValue.Item("BANK_STATE").ToString
            If l_strElement.Length > 35 Then
                Call m_BenefRptRej(p_oHashBenefValue, p_hwdRptRejectFile, _
                   p_intI, "IDS_LONGUEUR_STA", "", p_iNbOfRej)
                GoTo ExitFunction
            End If

            'Contrôle du pays de la banque du bénéficiaire
            l_strElement = p_oHashBenefValue.Item("BENEF_BANK_COUNTRY").ToString
            If Not String.IsNullOrEmpty(l_strElement) Then
                If Not IsCountryCode(l_strElement) Then
                    Call m_BenefRptRej(p_oHashBenefValue, p_hwdRptRejectFile, _
                       p_intI, "IDS_CODE_PAYS_DE", "", p_iNbOfRej)
                    GoTo ExitFunction
                End If
            Else
                p_oHashBenefValue.Item("BENEF_BANK_COUNTRY") = ""
            End If

            'Contrôle de la présence du Pays de la banque
            If m_iIBANStrict = 1 And String.IsNullOrEmpty(p_oHashBenefValue.Item("BENEF_BANK_COUNTRY").ToString) Then
                Call m_BenefRptRej(p_oHashBenefValue, p_hwdRptRejectFile, _
                   p_intI, "IDS_CODE_PAYS_BANQUE_VIDE", "", p_iNbOfRej)
                GoTo ExitFunction
            End If

            'Contrôle du code BIC
            l_strElement = p_oHashBenefValue.Item("BENEF_BIC_CODE").ToString
            If Not String.IsNullOrEmpty(l_strElement) Then
                If l_strElement.Length <> 8 And l_strElement.Length <> 11 Then
                    Call m_BenefRptRej(p_oHashBenefValue, p_hwdRptRejectFile, _
                       p_intI, "IDS_LONGUEUR_CODE", "", p_iNbOfRej)
                    GoTo ExitFunction
                End If
                If m_iBicCtrl = 1 Then
                    l_sbSql.Append("SELECT 1 FROM BIC WHERE BIC = N'")
                    l_sbSql.Append(l_strElement.Replace("'", "''"))
                    l_sbSql.Append("'")
                    p_oCmd.CommandText = l_sbSql.ToString
                    l_sbSql.Remove(0, l_sbSql.Length)
                    l_rsSearch = p_oCmd.Execute
                    If l_rsSearch.EOF Then
                        Call m_BenefRptRej(p_oHashBenefValue, p_hwdRptRejectFile, _
                           p_intI, "IDS_CODE_BIC_INEX", "", p_iNbOfRej)
                        l_rsSearch.Close()
                        l_rsSearch = Nothing
                        GoTo ExitFunction
                    End If
                    Call FreeDbContext(l_rsSearch, Nothing, Nothing, 0)
                End If
            Else
                If m_iDeductBic = 1 Then
                    p_oHashBenefValue.Item("BENEF_BIC_CODE") = DeduireBic("", p_oHashBenefValue.Item("BENEF_BANK_COUNTRY").ToString, p_oHashBenefValue.Item("BENEF_BANK_COUNTRY") & "XX" & p_oHashBenefValue.Item("BENEF_RIB"), p_oCmd)
                    If m_iIBANStrict = 1 And String.IsNullOrEmpty(p_oHashBenefValue.Item("BENEF_BIC_CODE").ToString) Then
                        Call m_BenefRptRej(p_oHashBenefValue, p_hwdRptRejectFile, _
                           p_intI, "IDS_CODE_BIC_NOTFOUND", "", p_iNbOfRej)
                        GoTo ExitFunction
                    End If
                End If
            End If

            'Contrôle du code BIC1
            l_strElement = p_oHashBenefValue.Item("BENEF_BIC_CODE1").ToString
            If Not String.IsNullOrEmpty(l_strElement) Then
                If l_strElement.Length <> 4 And l_strElement.Length <> 8 Then
                    Call m_BenefRptRej(p_oHashBenefValue, p_hwdRptRejectFile, _
                       p_intI, "IDS_LONGUEUR_CODE_BIC1", "", p_iNbOfRej)
                    GoTo ExitFunction
                End If
                If l_strElement.Length = 8 Then
                    If String.Compare(l_strElement.Substring(7, 1), "1") <> 0 Then
                        Call m_BenefRptRej(p_oHashBenefValue, p_hwdRptRejectFile, _
                           p_intI, "IDS_CODE_BIC1_INC", "", p_iNbOfRej)
                        GoTo ExitFunction
                    End If
                End If
                If m_iBicCtrl = 1 Then
                    l_sbSql.Append("SELECT 1 FROM BIC WHERE BIC = N'")
                    l_sbSql.Append(l_strElement.Replace("'", "''"))
                    l_sbSql.Append("'")
                    p_oCmd.CommandText = l_sbSql.ToString
                    l_rsSearch = p_oCmd.Execute
                    If l_rsSearch.EOF Then
                        Call m_BenefRptRej(p_oHashBenefValue, p_hwdRptRejectFile, _
                           p_intI, "IDS_CODE_BIC1_INEX", "", p_iNbOfRej)
                        l_rsSearch.Close()
                        l_rsSearch = Nothing
                        l_sbSql.Remove(0, l_sbSql.Length)
                        GoTo ExitFunction
                    End If
                    l_rsSearch.Close()
                    l_rsSearch = Nothing
                    l_sbSql.Remove(0, l_sbSql.Length)
                End If
            End If

            '*** Gestion du type de compte postal ***
            'MODULE POSTE 20081010
            '----
            l_strElement = p_oHashBenefValue.Item("POSTAL_ACCOUNT").ToString
            If Not String.IsNullOrEmpty(l_strElement) Then
                If l_strElement.Length > 34 Then
                    Call m_BenefRptRej(p_oHashBenefValue, p_hwdRptRejectFile, _
                       p_intI, "IDS_LE_CHAMP_POSTAL_ACCOUNT", "", p_iNbOfRej)
                    GoTo ExitFunction
                End If
            End If
            'Fin MODULE POSTE
            '----

            'Contrôle du type de RIB
            l_strElement = p_oHashBenefValue.Item("BENEF_RIB_TYPE").ToString
            If Not String.IsNullOrEmpty(l_strElement) Then
                Select Case l_strElement
                    Case "Local"
                        p_oHashBenefValue.Item("BENEF_RIB_TYPE") = "0"
                    Case "IBAN"
                        If String.IsNullOrEmpty(p_oHashBenefValue.Item("IBAN_KEY").ToString) Then
                            Call m_BenefRptRej(p_oHashBenefValue, p_hwdRptRejectFile, _
                                p_intI, "IDS_CLE_IBAN_NO", "", p_iNbOfRej)
                            GoTo ExitFunction
                        Else
                            p_oHashBenefValue.Item("BENEF_RIB_TYPE") = "1"
                        End If
                    Case "BBAN"
                        p_oHashBenefValue.Item("BENEF_RIB_TYPE") = "2"
                    Case Else
                        Call m_BenefRptRej(p_oHashBenefValue, p_hwdRptRejectFile, _
                               p_intI, "IDS_TYPE_RIB_IN", "", p_iNbOfRej)
                        GoTo ExitFunction
                End Select
            Else
                'Par défaut c'est local
                p_oHashBenefValue.Item("BENEF_RIB_TYPE") = "0"
            End If

            'Conversion du RIB
            If p_iConvRIB = 1 And String.Compare(p_oHashBenefValue.Item("BENEF_RIB_TYPE").ToString, "1") <> 0 Then
                If String.IsNullOrEmpty(p_oHashBenefValue.Item("BENEF_BANK_COUNTRY").ToString) Then
                    If Not String.IsNullOrEmpty(p_oHashBenefValue.Item("BENEF_BIC_CODE").ToString) Then
                        'Conversion du RIB en IBAN
                        p_oHashBenefValue.Item("BENEF_RIB_TYPE") = "1"
                        p_oHashBenefValue.Item("IBAN_KEY") = GetIBANKeyAccount(p_oHashBenefValue.Item("BENEF_RIB").ToString, p_oHashBenefValue.Item("BENEF_BIC_CODE").ToString.Substring(4, 2), p_oHashBenefValue.Item("BENEF_BIC_CODE").ToString)
                        p_iIbanMod = 1
                    Else
                        p_iIbanMod = -1
                    End If
                Else
                    If String.Compare(p_oHashBenefValue.Item("BENEF_BANK_COUNTRY").ToString, "BG") = 0 _
                    OrElse String.Compare(p_oHashBenefValue.Item("BENEF_BANK_COUNTRY").ToString, "GI") = 0 _
                    OrElse String.Compare(p_oHashBenefValue.Item("BENEF_BANK_COUNTRY").ToString, "IE") = 0 _
                    OrElse String.Compare(p_oHashBenefValue.Item("BENEF_BANK_COUNTRY").ToString, "NL") = 0 _
                    OrElse String.Compare(p_oHashBenefValue.Item("BENEF_BANK_COUNTRY").ToString, "RO") = 0 _
                    OrElse String.Compare(p_oHashBenefValue.Item("BENEF_BANK_COUNTRY").ToString, "GB") = 0 _
                    OrElse String.Compare(p_oHashBenefValue.Item("BENEF_BANK_COUNTRY").ToString, "MT") = 0 _
                    OrElse String.Compare(p_oHashBenefValue.Item("BENEF_BANK_COUNTRY").ToString, "LV") = 0 _
                    Then
                        If String.IsNullOrEmpty(p_oHashBenefValue.Item("BENEF_BIC_CODE").ToString) AndAlso String.IsNullOrEmpty(p_oHashBenefValue.Item("BENEF_BIC_CODE1").ToString) Then
                            p_iIbanMod = -2
                        Else
                            p_oHashBenefValue.Item("BENEF_RIB_TYPE") = "1"
                            If Not String.IsNullOrEmpty(p_oHashBenefValue.Item("BENEF_BIC_CODE1").ToString) Then
                                p_oHashBenefValue.Item("IBAN_KEY") = GetIBANKeyAccount(p_oHashBenefValue.Item("BENEF_RIB").ToString, p_oHashBenefValue.Item("BENEF_BANK_COUNTRY").ToString, p_oHashBenefValue.Item("BENEF_BIC_CODE1").ToString)
                            Else
                                p_oHashBenefValue.Item("IBAN_KEY") = GetIBANKeyAccount(p_oHashBenefValue.Item("BENEF_RIB").ToString, p_oHashBenefValue.Item("BENEF_BANK_COUNTRY").ToString, p_oHashBenefValue.Item("BENEF_BIC_CODE").ToString)
                            End If
                            p_iIbanMod = 1
                        End If
                    Else
                        '	Conversion du RIB en IBAN
                        p_oHashBenefValue.Item("BENEF_RIB_TYPE") = "1"
                        p_oHashBenefValue.Item("IBAN_KEY") = GetIBANKeyAccount(p_oHashBenefValue.Item("BENEF_RIB").ToString, p_oHashBenefValue.Item("BENEF_BANK_COUNTRY").ToString, "")
                        p_iIbanMod = 1
                    End If
                End If
            End If

            'Contrôle du RIB
            l_strElement = p_oHashBenefValue.Item("BENEF_RIB").ToString
            'Si le compte est vide, il est contrôlé par la suite
            If Not String.IsNullOrEmpty(l_strElement) Then
                If l_strElement.Length > 30 Then
                    Call m_BenefRptRej(p_oHashBenefValue, p_hwdRptRejectFile, _
                       p_intI, "IDS_LONGUEUR_IDE", "", p_iNbOfRej)
                    GoTo ExitFunction
                End If
            End If

            'Contrôle de l'IBAN
            l_strElement = p_oHashBenefValue.Item("BENEF_BIC_CODE1").ToString
            If Not String.IsNullOrEmpty(l_strElement) _
            AndAlso (String.Compare(p_oHashBenefValue.Item("BENEF_BANK_COUNTRY").ToString, "BG") = 0 _
            OrElse String.Compare(p_oHashBenefValue.Item("BENEF_BANK_COUNTRY").ToString, "GI") = 0 _
            OrElse String.Compare(p_oHashBenefValue.Item("BENEF_BANK_COUNTRY").ToString, "IE") = 0 _
            OrElse String.Compare(p_oHashBenefValue.Item("BENEF_BANK_COUNTRY").ToString, "NL") = 0 _
            OrElse String.Compare(p_oHashBenefValue.Item("BENEF_BANK_COUNTRY").ToString, "RO") = 0 _
            OrElse String.Compare(p_oHashBenefValue.Item("BENEF_BANK_COUNTRY").ToString, "GB") = 0 _
            OrElse String.Compare(p_oHashBenefValue.Item("BENEF_BANK_COUNTRY").ToString, "MT") = 0 _
            OrElse String.Compare(p_oHashBenefValue.Item("BENEF_BANK_COUNTRY").ToString, "LV") = 0) _
            Then
                If Not IsValidIBANAccount(p_oHashBenefValue.Item("BENEF_RIB").ToString, p_oHashBenefValue.Item("BENEF_BANK_COUNTRY").ToString, l_strElement, p_oHashBenefValue.Item("IBAN_KEY").ToString) Then
                    Call m_BenefRptRej(p_oHashBenefValue, p_hwdRptRejectFile, _
                       p_intI, "IDS_LE_NUMERO_DE", "", p_iNbOfRej)
                    GoTo ExitFunction
                End If
            Else
                If String.Compare(p_oHashBenefValue.Item("BENEF_RIB_TYPE").ToString, "1") = 0 Then
                    If Not IsValidIBANAccount(p_oHashBenefValue.Item("BENEF_RIB").ToString, p_oHashBenefValue.Item("BENEF_BANK_COUNTRY").ToString, p_oHashBenefValue.Item("BENEF_BIC_CODE").ToString, p_oHashBenefValue.Item("IBAN_KEY").ToString) Then
                        Call m_BenefRptRej(p_oHashBenefValue, p_hwdRptRejectFile, _
                           p_intI, "IDS_LE_NUMERO_DE", "", p_iNbOfRej)
                        GoTo ExitFunction
                    End If
                End If
            End If

            'Contrôle de l'identifiant de la banque dans l'IBAN
            If m_iCtrlIdBankCpteBenef = 1 AndAlso String.Compare(p_oHashBenefValue.Item("BENEF_RIB_TYPE").ToString, "1") = 0 Then
                If Not ValIbanIdBank("", p_oHashBenefValue.Item("BENEF_BANK_COUNTRY").ToString, _
                                     p_oHashBenefValue.Item("BENEF_BANK_COUNTRY") & p_oHashBenefValue.Item("IBAN_KEY") & p_oHashBenefValue.Item("BENEF_RIB"), p_oCmd) Then
                    Call m_BenefRptRej(p_oHashBenefValue, p_hwdRptRejectFile, _
                        p_intI, "IDS_ID_BANK_INVAL", "", p_iNbOfRej)
                    GoTo ExitFunction
                End If
            End If

            'Contrôle de la combinaison BIC/IBAN
            If m_iCtrlCombiBicIban = 1 AndAlso String.Compare(p_oHashBenefValue.Item("BENEF_RIB_TYPE").ToString, "1") = 0 Then
                If Not ValCombiBicIban("", p_oHashBenefValue.Item("BENEF_BANK_COUNTRY").ToString, _
                                     p_oHashBenefValue.Item("BENEF_BANK_COUNTRY") & p_oHashBenefValue.Item("IBAN_KEY") & p_oHashBenefValue.Item("BENEF_RIB"), _
                                     p_oHashBenefValue.Item("BENEF_BIC_CODE").ToString, p_oCmd) Then
                    Call m_BenefRptRej(p_oHashBenefValue, p_hwdRptRejectFile, _
                        p_intI, "IDS_COMB_BICIBAN_INVAL", "", p_iNbOfRej)
                    GoTo ExitFunction
                End If
            End If


            'Contrôle du compte devise
            l_strElement = p_oHashBenefValue.Item("DEVISE_ACCT").ToString
            If Not String.IsNullOrEmpty(l_strElement) Then
                If Not IsCurrencyCode(l_strElement) Then
                    Call m_BenefRptRej(p_oHashBenefValue, p_hwdRptRejectFile, _
                       p_intI, "IDS_CODE_DEVISE", "", p_iNbOfRej)
                    GoTo ExitFunction
                End If
            End If

            'Contrôle du compte domestique
            l_strElement = p_oHashBenefValue.Item("DOM_ACCT").ToString
            If l_strElement.Length > 24 Then
                Call m_BenefRptRej(p_oHashBenefValue, p_hwdRptRejectFile, _
                   p_intI, "IDS_LONGUEUR_DO", "", p_iNbOfRej)
                GoTo ExitFunction
            End If


            'Gestion du groupe bénéficiaire
            l_strElement = p_oHashBenefValue.Item("BENEFICIARY_GROUP").ToString
            If Not String.IsNullOrEmpty(l_strElement) Then
                l_sbSql.Append("SELECT IDGRP from GRP_BENEF where LIBELLE = N'")
                l_sbSql.Append(l_strElement.Replace("'", "''").Trim)
                l_sbSql.Append("' and VPNAME = '")
                l_sbSql.Append(Entity_Name.Replace("'", "''"))
                l_sbSql.Append("'")

                '20110831
                Try
                    '20110713 - Ajout gestion erreur
                    p_oCmd.CommandText = l_sbSql.ToString
                    l_rsSearch = p_oCmd.Execute
                    l_sbSql.Remove(0, l_sbSql.Length)
                Catch ex As Exception
                    '20110713 - Ajout gestion erreur
                    l_rsSearch = Nothing
                    Call m_BenefRptRej(p_oHashBenefValue, p_hwdRptRejectFile, _
                        p_intI, "IDS_ERREUR_DE_R", ex.Message, p_iNbOfRej)
                    GoTo ExitFunction
                End Try

                If l_rsSearch.EOF Then
                    Call m_BenefRptRej(p_oHashBenefValue, p_hwdRptRejectFile, _
                       p_intI, "IDS_GROUPE_DE_B", "", p_iNbOfRej)
                    l_rsSearch.Close()
                    GoTo ExitFunction
                Else
                    p_oHashBenefValue.Item("BENEFICIARY_GROUP") = l_rsSearch.Fields("IDGRP").Value
                End If

                l_rsSearch.Close()
                l_rsSearch = Nothing
            End If

            'Contrôles de l'objet BenefOtherAccount
            For Each l_oOtherAccount As BenefOtherAccount In CType(p_oHashBenefValue.Item("OTHERACCTLIST"), List(Of BenefOtherAccount))
                With l_oOtherAccount
                    'Contrôle du type de RIB
                    If Not String.IsNullOrEmpty(.type) Then
                        Select Case .type
                            Case "Local"
                                .type = "0"
                            Case "IBAN"
                                If String.IsNullOrEmpty(.IBAN_key) Then
                                    Call m_BenefRptRej(p_oHashBenefValue, p_hwdRptRejectFile, _
                                        p_intI, "IDS_CLE_IBAN_NO", "", p_iNbOfRej)
                                    GoTo ExitFunction
                                Else
                                    .type = "1"
                                End If
                            Case "BBAN"
                                .type = "2"
                            Case Else
                                Call m_BenefRptRej(p_oHashBenefValue, p_hwdRptRejectFile, _
                                       p_intI, "IDS_TYPE_RIB_IN", "", p_iNbOfRej)
                                GoTo ExitFunction
                        End Select
                    Else
                        'Par défaut c'est local
                        .type = "0"
                    End If

                    'Contrôle de l'IBAN
                    If String.Compare(.type, "1") = 0 Then
                        If Not IsValidIBANAccount(.account, .IBAN_country, .BIC, .IBAN_key) Then
                            Call m_BenefRptRej(p_oHashBenefValue, p_hwdRptRejectFile, _
                               p_intI, "IDS_LE_NUMERO_DE", "", p_iNbOfRej)
                            GoTo ExitFunction
                        End If
                    End If
                End With
            Next

            'Contrôle du téléchargement Exécuter pour le compte_Niveau de droit
            If Not String.IsNullOrEmpty(CP_Name) Then
                l_strElement = p_oHashBenefValue.Item("LOCAL_OR_CENTRAL").ToString
                If Not String.IsNullOrEmpty(l_strElement) Then
                    If String.Compare(l_strElement, "LOCAL") = 0 Then
                    ElseIf String.Compare(l_strElement, "GLOBAL") = 0 Then
                        l_sbSql.Append("SELECT VUNAME FROM BENEFUSRCREA WHERE VPNAME = '")
                        l_sbSql.Append(Entity_Name.Replace("'", "''"))
                        l_sbSql.Append("' AND VUNAME = '")
                        l_sbSql.Append(User_Name.Replace("'", "''"))
                        l_sbSql.Append("'")
                        Try
                            p_oCmd.CommandText = l_sbSql.ToString
                            l_rsSearch = p_oCmd.Execute
                            l_sbSql.Remove(0, l_sbSql.Length)
                            If l_rsSearch.EOF Then
                                Call m_BenefRptRej(p_oHashBenefValue, p_hwdRptRejectFile, _
                                                    p_intI, "IDS_NIV_DROIT_INSU", "", p_iNbOfRej)
                                l_rsSearch.Close()
                                GoTo ExitFunction
                            Else
                                Call FreeDbContext(l_rsSearch, Nothing, Nothing, 0)
                            End If
                        Catch ex As Exception
                            l_rsSearch = Nothing
                            Call m_BenefRptRej(p_oHashBenefValue, p_hwdRptRejectFile, _
                               p_intI, "IDS_ERREUR_DE_R", ex.Message, p_iNbOfRej)
                            GoTo ExitFunction
                        End Try

                    Else
                        Call m_BenefRptRej(p_oHashBenefValue, p_hwdRptRejectFile, _
                        p_intI, "IDS_VALUE_NOT_SUP", "", p_iNbOfRej)
                        GoTo ExitFunction
                    End If
                End If
            End If

            'Contrôle de la valeur du champ Mis à disposition pour :
            If CP_Type = 1 Then
                l_strElement = p_oHashBenefValue.Item("AVAILABLE_FOR").ToString

                If Not String.IsNullOrEmpty(l_strElement) Then
                    If String.Compare(l_strElement, "*") = 0 Then
                    Else
                        Dim tabStrAVAILABLE() As String = l_strElement.Split(";"c)
                        For i As Integer = 0 To tabStrAVAILABLE.GetLength(0) - 1
                            l_sbSql.Append("SELECT NAME_CP from DTSPAYPARTIES where VPNAME = '")
                            l_sbSql.Append(tabStrAVAILABLE(i).Replace("'", "''"))
                            l_sbSql.Append("'")

                            Try
                                p_oCmd.CommandText = l_sbSql.ToString
                                l_rsSearch = p_oCmd.Execute
                                l_sbSql.Remove(0, l_sbSql.Length)
                            Catch ex As Exception
                                l_rsSearch = Nothing
                                Call m_BenefRptRej(p_oHashBenefValue, p_hwdRptRejectFile, _
                               p_intI, "IDS_ERREUR_DE_R", ex.Message, p_iNbOfRej)
                                GoTo ExitFunction
                            End Try

                            If l_rsSearch.EOF Then
                                Call m_BenefRptRej(p_oHashBenefValue, p_hwdRptRejectFile, _
                                   p_intI, "IDS_ENTITE_INEX", "", p_iNbOfRej)
                                l_rsSearch.Close()
                                GoTo ExitFunction
                            Else
                                If l_rsSearch.Fields("NAME_CP").Value Is System.DBNull.Value Then
                                    Call m_BenefRptRej(p_oHashBenefValue, p_hwdRptRejectFile, _
                                   p_intI, "IDS_ENTITE_RATTACH", "", p_iNbOfRej)
                                    l_rsSearch.Close()
                                    GoTo ExitFunction
                                Else

                                    If String.Compare(Entity_Name, l_rsSearch.Fields("NAME_CP").Value.ToString.Trim) <> 0 Then
                                        Call m_BenefRptRej(p_oHashBenefValue, p_hwdRptRejectFile, _
                                    p_intI, "IDS_ENTITE_RATTACH", "", p_iNbOfRej)
                                        l_rsSearch.Close()
                                        GoTo ExitFunction
                                    End If
                                End If
                            End If

                            Call FreeDbContext(l_rsSearch, Nothing, Nothing, 0)
                        Next
                    End If
                End If
            End If


            If m_iImpBenefReplaceMode = 1 Then
                l_sbSql.Append("DELETE FROM DTSPAYBENEF WHERE VPNAME='")
                l_sbSql.Append(Entity_Name.Replace("'", "''"))
                l_sbSql.Append("'")
                p_oCmd.CommandText = l_sbSql.ToString
                p_oCmd.Execute()
                l_sbSql.Remove(0, l_sbSql.Length)

                p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
            End If

            '*** Recherche de l'existence du bénéficiaire ***
            'Seulement dans la mdthèque principale
            If CP_Type = 1 OrElse String.IsNullOrEmpty(p_oHashBenefValue.Item("LOCAL_OR_CENTRAL").ToString) OrElse String.Compare(p_oHashBenefValue.Item("LOCAL_OR_CENTRAL").ToString, "LOCAL") = 0 Then
                l_sbSql.Append("SELECT BENEF_RIB from DTSPAYBENEF where BENEF_NAME = N'")
                l_sbSql.Append(p_oHashBenefValue.Item("BENEF_NAME").ToString.Replace("'", "''").Trim)
                l_sbSql.Append("' and VPNAME = '")
                l_sbSql.Append(Entity_Name.Replace("'", "''"))
                l_sbSql.Append("'")
            Else
                l_sbSql.Append("SELECT BENEF_RIB from DTSPAYBENEF where BENEF_NAME = N'")
                l_sbSql.Append(p_oHashBenefValue.Item("BENEF_NAME").ToString.Replace("'", "''").Trim)
                l_sbSql.Append("' and VPNAMEORI = '")
                l_sbSql.Append(Entity_Name.Replace("'", "''"))
                l_sbSql.Append("' and VPNAME = '")
                l_sbSql.Append(CP_Name.Replace("'", "''"))
                l_sbSql.Append("'")
            End If

            '20110831
            Try
                '20110713 - Ajout gestion erreur
                p_oCmd.CommandText = l_sbSql.ToString
                l_rsSearch = p_oCmd.Execute
                l_sbSql.Remove(0, l_sbSql.Length)
            Catch ex As Exception
                '20110713 - Ajout gestion erreur
                l_rsSearch = Nothing
                Call m_BenefRptRej(p_oHashBenefValue, p_hwdRptRejectFile, _
                    p_intI, "IDS_ERREUR_DE_R", ex.Message, p_iNbOfRej)
                GoTo ExitFunction
            End Try

            If Not l_rsSearch.EOF Then
                'Même bénéficiaire; ils vont le mettre à jour
                p_iMode = 2
                If m_iCanUpdateBenefFromMdtheque = 3 Then
                    Call m_BenefRptRej(p_oHashBenefValue, p_hwdRptRejectFile, _
                       p_intI, "IDS_UPDATE_FROM_MDTHEQUE", "", p_iNbOfRej)
                    l_rsSearch.Close()
                    GoTo ExitFunction
                Else
                    If l_rsSearch.Fields("BENEF_RIB").Value Is System.DBNull.Value Then
                        p_strOldCpte = ""
                    Else
                        p_strOldCpte = l_rsSearch.Fields("BENEF_RIB").Value.ToString
                    End If
                End If
            Else
                'Ils vont le créer
                p_iMode = 1
                If m_iCanCreateBenefFromMdtheque = 3 Then
                    Call m_BenefRptRej(p_oHashBenefValue, p_hwdRptRejectFile, _
                       p_intI, "IDS_CREATE_FROM_MDTHEQUE", "", p_iNbOfRej)
                    l_rsSearch.Close()
                    GoTo ExitFunction
                Else
                    If m_iCanUpdateBenefFromRCD = 1 Then
                        ' 20090519 - Affiner le message
                        Call m_BenefRptRej(p_oHashBenefValue, p_hwdRptRejectFile, _
                           p_intI, "IDS_CREATE_FROM_RCD", "", p_iNbOfRej)
                        l_rsSearch.Close()
                        GoTo ExitFunction
                    End If
                End If
            End If


            Call FreeDbContext(l_rsSearch, Nothing, Nothing, 0)
            l_sbSql = Nothing

            'Retour OK
            l_blnRet = True

        Catch ex As Exception
            l_sbSql = Nothing
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[14004]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[14004]" & ex.Message)
            End If
        End Try

ExitFunction:
        Return l_blnRet

    End Function
End Class
