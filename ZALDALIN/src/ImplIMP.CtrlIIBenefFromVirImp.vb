' Validates one beneficiary record for an imported payment and then adds it to, or updates it in,
' the DTSPAYBENEF table. The record is read from the DTSPAYBENEF_TMP staging table into a
' hashtable keyed by column name. It is checked field by field, and the checks may write defaults,
' a deduced BIC, a converted RIB type and an IBAN key back into that hashtable. The first failed
' check writes a rejection through m_GenXmlRptRejet, sets p_blnError and leaves, so each record
' gets at most one rejection reason. If every check passes, the same hashtable becomes an INSERT
' or UPDATE for the current entity, and a success entry is written through
' m_GenXmlRptBenefSuccess.
Imports ADODB
Imports Microsoft.VisualBasic
Imports System
Imports System.Collections
Imports System.IO
Imports System.Text
Partial Public Class ImplIMP
    Inherits BASE

    ''' <summary>
    ''' p_hashVal supplies the IDTRSVIR and IDCAT values and is passed on to every report call.
    ''' p_blnError, p_strResidentPaye and p_strBankCountryPaye are outputs. The two strings are set
    ''' only once their checks have passed, so an earlier rejection leaves them as the caller passed
    ''' them. p_oCmd is reused for every query this method runs.
    ''' </summary>
    Private Sub m_CtrlIIBenefFromVirImp(ByRef p_hashVal As hashtable, ByRef p_blnError As Boolean, ByRef p_oCmd As Command, ByVal p_i As Integer, ByVal p_iConvRIB As Integer, ByVal p_iDeductCodeBic As Integer, ByRef p_hwdRjFile As StreamWriter, ByVal p_strVirType As String, ByRef p_strResidentPaye As String, ByRef p_hwdRptFile As StreamWriter, ByRef p_strBankCountryPaye As String, ByVal p_iThpnamemaxlength As Integer)
        ' hwTab holds the staging row's values by column name, and the checks update it in place.
        ' hRecptType is filled by the same SetDataToHash call and is later looked up with the same
        ' keys to give FormatValue a type for each column.
        Dim hwTab As New Hashtable
        Dim hRecptType As New Hashtable
        Dim oRs As Recordset = Nothing
        Dim strType As String = ""
        Dim blnCptModeStrict As Boolean = False
        ' Stays 0 unless the RIB-to-IBAN conversion branch runs. That branch sets it to 1 after a
        ' conversion, -1 when the bank country is empty and -2 when a listed country has no BIC.
        ' The final value goes to the success report.
        Dim iCtrlIBANKeyAccount As Integer = 0
        Dim strBenefRib As String = Nothing
        Dim strAuthorisedBook As String = Nothing
        Dim ide As IDictionaryEnumerator = Nothing
        Dim blnInsert As Boolean = True
        ' A single builder is used for every SQL statement in this method. It is emptied after
        ' each use because Append accumulates, and a leftover fragment would corrupt the next
        ' statement.
        Dim sbSelectQuery As New StringBuilder("", 4096)
        Dim sbField As New StringBuilder("", 4096)
        Dim sbValue As New StringBuilder("", 4096)
        ' Key column that links the staging row to the transfer. It is used in the first SELECT
        ' and is left out of both the INSERT and UPDATE column lists.
        Dim BENEFIDTRSVIR As String = "IDTRSVIR"
        Try
            p_blnError = False

            sbSelectQuery.Append("SELECT * FROM DTSPAYBENEF_TMP WHERE ")
            sbSelectQuery.Append(BENEFIDTRSVIR)
            sbSelectQuery.Append(" = ")
            ' The IDTRSVIR value from p_hashVal is appended as it is, without quotes, to select
            ' this transfer's staging row.
            sbSelectQuery.Append(p_hashVal(BENEFIDTRSVIR).ToString())
            p_oCmd.CommandText = sbSelectQuery.ToString()
            oRs = p_oCmd.Execute()
            ' Loads the recordset's values into hwTab and the column types into hRecptType. The
            ' recordset is closed right after and is not read again.
            SetDataToHash(hwTab, hRecptType, oRs, 1)
            oRs.Close()
            oRs = Nothing
            sbSelectQuery.Remove(0, sbSelectQuery.Length)

            ' Controle du type de tiers
            strType = hwTab("TYPE").ToString()
            ' TYPE must be "1", "2" or "3". An empty value is replaced by "3" in hwTab, so the
            ' stored beneficiary carries that default.
            If Not String.IsNullOrEmpty(strType) Then
                If strType <> "1" AndAlso strType <> "2" AndAlso strType <> "3" Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_PAY_TYPE_TIERS_IN", "", p_hwdRjFile, p_strVirType.ToString())
                    p_blnError = True
                    Exit Sub
                End If
            Else
                hwTab("TYPE") = "3"
            End If

            'Contrôle du code tiers
            strType = hwTab("BENEF_NAME").ToString()
            ' BENEF_NAME is required and may have at most 35 characters. It is also the value
            ' matched against DTSPAYBENEF further down to decide between insert and update.
            If String.IsNullOrEmpty(strType) Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_CODE_DU_BENE", "", p_hwdRjFile, p_strVirType.ToString())
                p_blnError = True
                Exit Sub
            Else
                If strType.Length > 35 Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_CODEI", "", p_hwdRjFile, p_strVirType.ToString())
                    p_blnError = True
                    Exit Sub
                End If
            End If

            'Contrôle du beneficiary label
            strType = hwTab("BENEF_LABEL").ToString()
            ' The label is required. Its limit comes from the caller and is also sent to the
            ' report as the message argument. For example, with a limit of 70, a 71-character
            ' label is rejected and "70" is passed.
            If String.IsNullOrEmpty(strType) Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_NOM_DU_BENE", "", p_hwdRjFile, p_strVirType.ToString())
                p_blnError = True
                Exit Sub
            Else
                If strType.Length > p_iThpnamemaxlength Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_BENEF_LABEL_LEN", p_iThpnamemaxlength.ToString(), p_hwdRjFile, p_strVirType.ToString())
                    p_blnError = True
                    Exit Sub
                End If
            End If

            'Contrôle du beneficiary ID_NATIONAL
            If hwTab("ID_NATIONAL").ToString().Length > 35 Then
                ' ID_NATIONAL is optional. Only its length is capped at 35, so an empty value
                ' passes.
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_ID", "", p_hwdRjFile, p_strVirType.ToString())
                p_blnError = True
                Exit Sub
            End If

            'Contrôle du code autre identifiant
            strType = hwTab("BENEF_ID_OTHER_TYPE").ToString()
            ' Only the codes listed in the cases are accepted. The empty cases do nothing and fall
            ' out of the Select, while Case Else rejects. For example, "15" passes and "12" is
            ' rejected. An empty type is stored as "0".
            If Not String.IsNullOrEmpty(strType) Then
                Select Case strType
                    Case "0"
                    Case "1"
                    Case "2"
                    Case "3"
                    Case "4"
                    Case "5"
                    Case "6"
                    Case "7"
                    Case "8"
                    Case "9"
                    Case "10"
                    Case "11"
                    Case "15"
                    Case "16"
                    Case "17"
                    Case "18"
                    Case "19"
                    Case "20"
                    Case "21"
                    Case "35"
                    Case "36"
                    Case "47"
                    Case "48"
                    Case "49"
                    Case Else
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_TYPE_AUTRE_I", "", p_hwdRjFile, p_strVirType.ToString())
                        p_blnError = True
                        Exit Sub
                End Select
            Else
                hwTab("BENEF_ID_OTHER_TYPE") = "0"
            End If

            'Contrôle du code national de la maison mère
            strType = hwTab("BENEF_ID_OTHER").ToString()
            ' Any type other than "0" makes BENEF_ID_OTHER required. With type "0", the identifier
            ' value is not checked.
            If String.Compare(hwTab("BENEF_ID_OTHER_TYPE").ToString(), "0") <> 0 Then
                If String.IsNullOrEmpty(strType) Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_AUTRE_IDENTIF", "", p_hwdRjFile, p_strVirType.ToString())
                    p_blnError = True
                    Exit Sub
                End If
                Select Case strType
                    Case "26", "28", "31", "33"
                        If (strType.Length > 4) Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_AU", "", p_hwdRjFile, p_strVirType.ToString())
                            p_blnError = True
                            Exit Sub
                        End If
                    Case "23", "25", "29"
                        If (strType.Length > 5) Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_AU", "", p_hwdRjFile, p_strVirType.ToString())
                            p_blnError = True
                            Exit Sub
                        End If
                    Case "13", "27"
                        If (strType.Length > 6) Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_AU", "", p_hwdRjFile, p_strVirType.ToString())
                            p_blnError = True
                            Exit Sub
                        End If
                    Case "12"
                        If strType.Length > 8 Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_AU", "", p_hwdRjFile, p_strVirType.ToString())
                            p_blnError = True
                            Exit Sub
                        End If
                    Case Else
                        If strType.Length > 35 Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_AU", "", p_hwdRjFile, p_strVirType.ToString())
                            p_blnError = True
                            Exit Sub
                        End If
                End Select
            End If

            'Contrôle de l'adresse du bénéficiaire
            If (hwTab("BENEF_ADDRESS").ToString().Length > 70) Then
                ' The address, postal code, province, town and state checks here only cap the
                ' length, at 70, 9, 5, 35 and 35 characters in that order, so empty values pass.
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_AD", "", p_hwdRjFile, p_strVirType.ToString())
                p_blnError = True
                Exit Sub
            End If

            'Contrôle du code postal du bénéficiaire
            If (hwTab("BENEF_POST_CODE").ToString().Length > 9) Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_CO", "", p_hwdRjFile, p_strVirType.ToString())
                p_blnError = True
                Exit Sub
            End If

            'Contrôle du code province du bénéficiaire
            If (hwTab("BENEF_CODE_PROV").ToString().Length > 5) Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_CP", "", p_hwdRjFile, p_strVirType.ToString())
                p_blnError = True
                Exit Sub
            End If

            'Controle de la ville du bénéficiaire
            If (hwTab("BENEF_TOWN").ToString().Length > 35) Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_VI", "", p_hwdRjFile, p_strVirType.ToString())
                p_blnError = True
                Exit Sub
            End If

            'Contrôle de l'etat du bénéficiaire
            If (hwTab("BENEF_STATE").ToString().Length > 35) Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_ST", "", p_hwdRjFile, p_strVirType.ToString())
                p_blnError = True
                Exit Sub
            End If

            'Contrôle du pays du bénéficiaire
            strType = hwTab("BENEF_COUNTRY").ToString()
            If Not String.IsNullOrEmpty(strType) Then
                ' The country is optional, but a non-empty value must pass IsCountryCode. An empty
                ' value is written back as "".
                If Not IsCountryCode(strType) Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_CODE_PAYS_D", "", p_hwdRjFile, p_strVirType.ToString())
                    p_blnError = True
                    Exit Sub
                End If
            Else
                hwTab("BENEF_COUNTRY") = ""
            End If

            'Contrôle de l'indicateur resident
            strType = hwTab("BENEF_NON_RESIDENT").ToString()
            If Not String.IsNullOrEmpty(strType) Then
                ' The non-resident flag must be "0" or "1", and an empty value becomes "0". The
                ' result is copied to p_strResidentPaye only after defaulting, so a record that
                ' passes this check returns "0" or "1".
                If strType <> "0" AndAlso strType <> "1" Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_VALEUR_NONR", "", p_hwdRjFile, p_strVirType.ToString())
                    p_blnError = True
                    Exit Sub
                End If
            Else
                hwTab("BENEF_NON_RESIDENT") = "0"
            End If
            p_strResidentPaye = hwTab("BENEF_NON_RESIDENT").ToString()

            'Contrôle du Nom de l’interlocuteur du bénéficiaire
            If (hwTab("BENEF_INTERLOCUTEUR").ToString().Length > 20) Then
                ' The interlocutor, service, telephone, fax and email checks cap lengths at 20, 6,
                ' 20, 20 and 70 characters. Empty values pass.
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_IN", "", p_hwdRjFile, p_strVirType.ToString())
                p_blnError = True
                Exit Sub
            End If

            'Contrôle du Service du bénéficiaire
            If (hwTab("BENEF_SERVICE").ToString().Length > 6) Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_SE", "", p_hwdRjFile, p_strVirType.ToString())
                p_blnError = True
                Exit Sub
            End If

            'Contrôle du Téléphone du bénéficiaire
            If (hwTab("BENEF_TELEPHONE").ToString().Length > 20) Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_TE", "", p_hwdRjFile, p_strVirType.ToString())
                p_blnError = True
                Exit Sub
            End If

            'Contrôle du Fax du bénéficiaire
            If (hwTab("BENEF_FAX").ToString().Length > 20) Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_FA", "", p_hwdRjFile, p_strVirType.ToString())
                p_blnError = True
                Exit Sub
            End If

            'Contrôle de l'Email du bénéficiaire
            If (hwTab("BENEF_EMAIL").ToString().Length > 70) Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_EM", "", p_hwdRjFile, p_strVirType.ToString())
                p_blnError = True
                Exit Sub
            End If
            'Contrôle du propriétaire du compte autorisé
            strType = hwTab("PROPRIO_COMPTE").ToString()
            If Not String.IsNullOrEmpty(strType) Then
                ' The account-owner flag must be "0" or "1", and an empty value becomes "1". The
                ' owner name, address, postal code and town are checked only when the flag is "0".
                If strType <> "0" AndAlso strType <> "1" Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_VALEUR_ACCOUNTOWNER", "", p_hwdRjFile, p_strVirType.ToString())
                    p_blnError = True
                    Exit Sub
                End If
            Else
                hwTab("PROPRIO_COMPTE") = "1"
            End If

            'Contrôle du Nom du propriétaire du compte autorisé
            If String.Compare(hwTab("PROPRIO_COMPTE").ToString(), "0") = 0 Then
                ' The owner field caps are 40, 40, 9 and 35 characters for name, address, postal
                ' code and town.
                If (hwTab("NOM_PROPRIO").ToString().Length > 40) Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_AON", "", p_hwdRjFile, p_strVirType.ToString())
                    p_blnError = True
                    Exit Sub
                End If
                'Contrôle de l'adresse du propriétaire du compte autorisé
                If (hwTab("ADDR_PROPRIO").ToString().Length > 40) Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_AOA", "", p_hwdRjFile, p_strVirType.ToString())
                    p_blnError = True
                    Exit Sub
                End If

                'Contrôle du Code postal du propriétaire du compte autorisé
                If (hwTab("CP_PROPRIO").ToString().Length > 9) Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_AOCP", "", p_hwdRjFile, p_strVirType.ToString())
                    p_blnError = True
                    Exit Sub
                End If

                'Contrôle de la ville du propriétaire du compte autorisé
                If (hwTab("VILLE_PROPRIO").ToString().Length > 35) Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_AOV", "", p_hwdRjFile, p_strVirType.ToString())
                    p_blnError = True
                    Exit Sub
                End If
            End If

            'Contrôle du libellé de l'Autorisé ou du responsable de l'utilisation du compte
            If (hwTab("AUTH_NUMBER").ToString().Length > 35) Then
                ' AUTH_NUMBER and, next, BENEF_BANK_NAME are only capped at 35 characters.
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_AUN", "", p_hwdRjFile, p_strVirType.ToString())
                p_blnError = True
                Exit Sub
            End If

            'Contrôle du nom de la banque beneficiaire
            If (hwTab("BENEF_BANK_NAME").ToString().Length > 35) Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_NOM", "", p_hwdRjFile, p_strVirType.ToString())
                p_blnError = True
                Exit Sub
            End If

            'Contrôle du code autre identifiant de la banque
            strType = hwTab("BANK_ID_OTHER_TYPE").ToString()
            If Not String.IsNullOrEmpty(strType) Then
                ' The bank's other-identifier type has its own list of accepted codes, wider than
                ' the beneficiary's list. An empty value is stored as "0".
                Select Case strType
                    Case "0"
                    Case "1"
                    Case "2"
                    Case "3"
                    Case "4"
                    Case "5"
                    Case "6"
                    Case "7"
                    Case "8"
                    Case "9"
                    Case "10"
                    Case "11"
                    Case "12"
                    Case "13"
                    Case "14"
                    Case "15"
                    Case "16"
                    Case "17"
                    Case "18"
                    Case "19"
                    Case "20"
                    Case "21"
                    Case "22"
                    Case "23"
                    Case "24"
                    Case "25"
                    Case "26"
                    Case "27"
                    Case "28"
                    Case "29"
                    Case "30"
                    Case "31"
                    Case "32"
                    Case "33"
                    Case "34"
                    Case "37"
                    Case "38"
                    Case "39"
                    Case "40"
                    Case "41"
                    Case "42"
                    Case "43"
                    Case "44"
                    Case "45"
                    Case "46"
                    Case "60"
                    Case "61"
                    Case "62"
                    Case "63"
                    Case "64"
                    Case "65"
                    Case "66"
                    Case "67"
                    Case Else
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_TYPE_AUTRE_ID", "", p_hwdRjFile, p_strVirType.ToString())
                        p_blnError = True
                        Exit Sub
                End Select
            Else
                hwTab("BANK_ID_OTHER_TYPE") = "0"
            End If

            'Contrôle de l'identifiant de la banque
            strType = hwTab("BANK_ID_OTHER").ToString()
            ' A non-zero type makes BANK_ID_OTHER required, and its length limit is chosen by the
            ' type. Types 26, 28, 31 and 33 allow 4 characters, 23, 25 and 29 allow 5, 13 and 27
            ' allow 6, and 12 allows 8. Any other type allows 35. For example, type "12" with a
            ' 9-character identifier is rejected.
            If String.Compare(hwTab("BANK_ID_OTHER_TYPE").ToString(), "0") <> 0 Then
                If String.IsNullOrEmpty(strType) Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_AUTRE_IDENTIFI", "", p_hwdRjFile, p_strVirType.ToString())
                    p_blnError = True
                    Exit Sub
                End If
                Select Case hwTab("BANK_ID_OTHER_TYPE").ToString()
                    Case "26", "28", "31", "33"
                        If (strType.Length > 4) Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_AU", "", p_hwdRjFile, p_strVirType.ToString())
                            p_blnError = True
                            Exit Sub
                        End If
                    Case "23", "25", "29"
                        If (strType.Length > 5) Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_AU", "", p_hwdRjFile, p_strVirType.ToString())
                            p_blnError = True
                            Exit Sub
                        End If
                    Case "13", "27"
                        If (strType.Length > 6) Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_AU", "", p_hwdRjFile, p_strVirType.ToString())
                            p_blnError = True
                            Exit Sub
                        End If
                    Case "12"
                        If strType.Length > 8 Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_AU", "", p_hwdRjFile, p_strVirType.ToString())
                            p_blnError = True
                            Exit Sub
                        End If
                    Case Else
                        If strType.Length > 35 Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_AU", "", p_hwdRjFile, p_strVirType.ToString())
                            p_blnError = True
                            Exit Sub
                        End If
                End Select
            End If

            'Contrôle de l'adresse de la banque beneficiaire
            If (hwTab("BENEF_BANK_ADDRESS").ToString().Length > 70) Then
                ' The bank address, postal code, province, town and state are capped at 70, 9, 5,
                ' 35 and 35 characters.
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_ADR", "", p_hwdRjFile, p_strVirType.ToString())
                p_blnError = True
                Exit Sub
            End If

            'Contrôle du code postal de la banque beneficiaire
            If (hwTab("BENEF_BANK_POST_CO").ToString().Length > 9) Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_COD", "", p_hwdRjFile, p_strVirType.ToString())
                p_blnError = True
                Exit Sub
            End If

            'Contrôle du code province de la banque beneficiaire
            If (hwTab("BANK_CODE_PROV").ToString().Length > 5) Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_CPR", "", p_hwdRjFile, p_strVirType.ToString())
                p_blnError = True
                Exit Sub
            End If

            'Contrôle de la ville de la banque beneficiaire
            If (hwTab("BENEF_BANK_TOWN").ToString().Length > 35) Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_VIL", "", p_hwdRjFile, p_strVirType.ToString())
                p_blnError = True
                Exit Sub
            End If

            'Contrôle de l'etat de la banque beneficiaire
            If (hwTab("BANK_STATE").ToString().Length > 35) Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_STA", "", p_hwdRjFile, p_strVirType.ToString())
                p_blnError = True
                Exit Sub
            End If

            'Contrôle du pays de la banque beneficiaire
            strType = hwTab("BENEF_BANK_COUNTRY").ToString()
            ' The bank country follows the same rule as the beneficiary country. It is copied to
            ' p_strBankCountryPaye after an empty value has been normalised to "".
            If Not String.IsNullOrEmpty(strType) Then
                If Not IsCountryCode(strType) Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_CODE_PAYS_DE", "", p_hwdRjFile, p_strVirType.ToString())
                    p_blnError = True
                    Exit Sub
                End If
            Else
                hwTab("BENEF_BANK_COUNTRY") = ""
            End If
            p_strBankCountryPaye = hwTab("BENEF_BANK_COUNTRY").ToString()

            'Contrôle du code BIC de la banque beneficiaire
            strType = hwTab("BENEF_BIC_CODE").ToString()
            If Not String.IsNullOrEmpty(strType) Then
                ' A non-empty BIC must have 8 or 11 characters. When m_iBicCtrl is 1, it must also
                ' exist in the BIC table. Single quotes are doubled so the value stays inside the
                ' N'...' literal.
                If Not (strType.Length = 8) And Not (strType.Length = 11) Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_CODE", "", p_hwdRjFile, p_strVirType.ToString())
                    p_blnError = True
                    Exit Sub
                ElseIf m_iBicCtrl = 1 Then
                    sbSelectQuery.Append("SELECT 1 FROM BIC WHERE BIC = N'")
                    sbSelectQuery.Append(strType.Replace("'", "''"))
                    sbSelectQuery.Append("'")
                    p_oCmd.CommandText = sbSelectQuery.ToString()
                    oRs = p_oCmd.Execute()
                    ' Both branches close the recordset and clear the builder, because the builder
                    ' is reused for later queries.
                    If oRs.EOF Then
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_CODE_BIC_INEX", "", p_hwdRjFile, p_strVirType.ToString())
                        oRs.Close()
                        oRs = Nothing
                        sbSelectQuery.Remove(0, sbSelectQuery.Length)
                        p_blnError = True
                        Exit Sub
                    Else
                        oRs.Close()
                        oRs = Nothing
                        sbSelectQuery.Remove(0, sbSelectQuery.Length)
                    End If
                End If
            Else
                ' With no BIC, p_iDeductCodeBic at 1 and a RIB type of "1", a BIC is deduced from
                ' the bank country and a string made of that country, the literal "XX" and the
                ' account number. The RIB type tested here is the raw staged value, because its
                ' default is applied further down. The deduced BIC is written back, so the IBAN
                ' checks and the stored row use it.
                If p_iDeductCodeBic = 1 AndAlso String.Compare(hwTab("BENEF_RIB_TYPE").ToString(), "1") = 0 Then
                    hwTab("BENEF_BIC_CODE") = DeduireBic("", hwTab("BENEF_BANK_COUNTRY").ToString(), hwTab("BENEF_BANK_COUNTRY") & "XX" & hwTab("BENEF_RIB"), p_oCmd)
                End If
            End If

            'Contrôle du code BIC1 de la banque beneficiaire
            strType = hwTab("BENEF_BIC_CODE1").ToString()
            If Not String.IsNullOrEmpty(strType) Then
                ' BIC1 must have 4 or 8 characters. With 8, the eighth character (index 7) must be
                ' "1". For example, "ABCDEFG1" passes and "ABCDEFGH" is rejected.
                If Not (strType.Length = 4) And Not (strType.Length = 8) Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_CODE_BIC1", "", p_hwdRjFile, p_strVirType.ToString())
                    p_blnError = True
                    Exit Sub
                ElseIf strType.Length = 8 Then
                    If String.Compare(strType.Substring(7, 1), "1") <> 0 Then
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_CODE_BIC1_INC", "", p_hwdRjFile, p_strVirType.ToString())
                        p_blnError = True
                        Exit Sub
                    End If
                End If
                ' The BIC table lookup applies to BIC1 at either length when m_iBicCtrl is 1.
                If m_iBicCtrl = 1 Then
                    sbSelectQuery.Append("SELECT 1 FROM BIC WHERE BIC = N'")
                    sbSelectQuery.Append(strType.Replace("'", "''"))
                    sbSelectQuery.Append("'")
                    p_oCmd.CommandText = sbSelectQuery.ToString()
                    oRs = p_oCmd.Execute()
                    If oRs.EOF Then
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_CODE_BIC1_INEX", "", p_hwdRjFile, p_strVirType.ToString())
                        oRs.Close()
                        oRs = Nothing
                        sbSelectQuery.Remove(0, sbSelectQuery.Length)
                        p_blnError = True
                        Exit Sub
                    Else
                        oRs.Close()
                        oRs = Nothing
                        sbSelectQuery.Remove(0, sbSelectQuery.Length)
                    End If
                End If
            End If

            'Contrôle du compte postal
            strType = hwTab("POSTAL_ACCOUNT").ToString()
            ' The postal account is optional and capped at 34 characters.
            If Not String.IsNullOrEmpty(strType) AndAlso strType.Length > 34 Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LE_CHAMP_POSTAL_ACCOUNT", "", p_hwdRjFile, p_strVirType.ToString())
                p_blnError = True
                Exit Sub
            End If

            'Contrôle du type de rib
            strType = hwTab("BENEF_RIB_TYPE").ToString()
            If Not String.IsNullOrEmpty(strType) Then
                ' The RIB type must be "0", "1" or "2", and an empty value becomes "0". Type "1"
                ' is the one the IBAN checks below act on.
                If strType <> "0" AndAlso strType <> "1" AndAlso strType <> "2" Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_TYPE_RIB_IN", "", p_hwdRjFile, p_strVirType.ToString())
                    p_blnError = True
                    Exit Sub
                End If
            Else
                hwTab("BENEF_RIB_TYPE") = "0"
            End If

            'Conversion de l'identifiant du compte bénéficiaire au format IBAN
            If (p_iConvRIB = 1 And String.Compare(hwTab("BENEF_RIB_TYPE").ToString(), "1") <> 0) Then

                ' Conversion runs only when p_iConvRIB is 1 and the RIB type is not already "1".
                ' With an empty bank country, nothing is converted and the flag becomes -1.
                If String.IsNullOrEmpty(hwTab("BENEF_BANK_COUNTRY").ToString()) Then
                    iCtrlIBANKeyAccount = -1
                ElseIf String.Compare(hwTab("BENEF_BANK_COUNTRY").ToString(), "BG") = 0 OrElse _
                       String.Compare(hwTab("BENEF_BANK_COUNTRY").ToString(), "GI") = 0 OrElse _
                       String.Compare(hwTab("BENEF_BANK_COUNTRY").ToString(), "IE") = 0 OrElse _
                       String.Compare(hwTab("BENEF_BANK_COUNTRY").ToString(), "NL") = 0 OrElse _
                       String.Compare(hwTab("BENEF_BANK_COUNTRY").ToString(), "RO") = 0 OrElse _
                        String.Compare(hwTab("BENEF_BANK_COUNTRY").ToString(), "GB") = 0 OrElse _
                       String.Compare(hwTab("BENEF_BANK_COUNTRY").ToString(), "MT") = 0 OrElse _
                       String.Compare(hwTab("BENEF_BANK_COUNTRY").ToString(), "LV") = 0 Then

                    ' For BG, GI, IE, NL, RO, GB, MT and LV, conversion needs a BIC or BIC1.
                    ' Without either, the type is left unchanged and the flag becomes -2.
                    If String.IsNullOrEmpty(hwTab("BENEF_BIC_CODE").ToString()) AndAlso _
                        String.IsNullOrEmpty(hwTab("BENEF_BIC_CODE1").ToString()) Then
                        iCtrlIBANKeyAccount = -2
                    Else
                        ' Once converted, the RIB type is set to "1", so the IBAN validations
                        ' below apply to this record. The computed key is stored in IBAN_KEY.
                        hwTab("BENEF_RIB_TYPE") = "1"
                        ' BIC1 is preferred over BIC when both are present.
                        If Not String.IsNullOrEmpty(hwTab("BENEF_BIC_CODE1").ToString()) Then
                            hwTab("IBAN_KEY") = GetIBANKeyAccount(hwTab("BENEF_RIB").ToString(), hwTab("BENEF_BANK_COUNTRY").ToString(), hwTab("BENEF_BIC_CODE1").ToString())
                        Else
                            hwTab("IBAN_KEY") = GetIBANKeyAccount(hwTab("BENEF_RIB").ToString(), hwTab("BENEF_BANK_COUNTRY").ToString(), hwTab("BENEF_BIC_CODE").ToString())
                        End If
                        iCtrlIBANKeyAccount = 1
                    End If
                Else
                        ' Any other non-empty country is converted without a BIC, by passing an
                        ' empty string to GetIBANKeyAccount.
                        hwTab("BENEF_RIB_TYPE") = "1"
                        hwTab("IBAN_KEY") = GetIBANKeyAccount(hwTab("BENEF_RIB").ToString(), hwTab("BENEF_BANK_COUNTRY").ToString(), "")
                        iCtrlIBANKeyAccount = 1
                End If
            End If

            'Contrôle du numéro de compte bénéficiaire
            strType = hwTab("BENEF_RIB").ToString()
            ' The account number is required and capped at 30 characters. This is checked after
            ' any conversion, which leaves BENEF_RIB as it was and only adds IBAN_KEY.
            If String.IsNullOrEmpty(strType) Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_IDENTIFIANT_B", "", p_hwdRjFile, p_strVirType.ToString())
                p_blnError = True
                Exit Sub
            Else
                If strType.Length > 30 Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_IDE", "", p_hwdRjFile, p_strVirType.ToString())
                    p_blnError = True
                    Exit Sub
                End If
            End If

            ' Only type "1" accounts are validated by IsValidIBANAccount with the stored IBAN_KEY.
            ' For the listed countries, BIC1 is used when present. Otherwise BENEF_BIC_CODE is
            ' used, which may be the deduced one.
            If String.Compare(hwTab("BENEF_RIB_TYPE").ToString(), "1") = 0 Then
                strType = hwTab("BENEF_BIC_CODE1").ToString()
                If Not String.IsNullOrEmpty(strType) Then
                    If String.Compare(hwTab("BENEF_BANK_COUNTRY").ToString(), "BG") = 0 OrElse _
                       String.Compare(hwTab("BENEF_BANK_COUNTRY").ToString(), "GI") = 0 OrElse _
                       String.Compare(hwTab("BENEF_BANK_COUNTRY").ToString(), "IE") = 0 OrElse _
                       String.Compare(hwTab("BENEF_BANK_COUNTRY").ToString(), "NL") = 0 OrElse _
                       String.Compare(hwTab("BENEF_BANK_COUNTRY").ToString(), "RO") = 0 OrElse _
                        String.Compare(hwTab("BENEF_BANK_COUNTRY").ToString(), "GB") = 0 OrElse _
                       String.Compare(hwTab("BENEF_BANK_COUNTRY").ToString(), "MT") = 0 OrElse _
                       String.Compare(hwTab("BENEF_BANK_COUNTRY").ToString(), "LV") = 0 Then

                        If Not IsValidIBANAccount(hwTab("BENEF_RIB").ToString(), hwTab("BENEF_BANK_COUNTRY").ToString(), strType, hwTab("IBAN_KEY").ToString()) Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LE_NUMERO_DE", "", p_hwdRjFile, p_strVirType.ToString())
                            p_blnError = True
                            Exit Sub
                        End If
                    Else
                        If Not IsValidIBANAccount(hwTab("BENEF_RIB").ToString(), hwTab("BENEF_BANK_COUNTRY").ToString(), hwTab("BENEF_BIC_CODE").ToString(), hwTab("IBAN_KEY").ToString()) Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LE_NUMERO_DE", "", p_hwdRjFile, p_strVirType.ToString())
                            p_blnError = True
                            Exit Sub
                        End If
                    End If
                Else
                    If Not IsValidIBANAccount(hwTab("BENEF_RIB").ToString(), hwTab("BENEF_BANK_COUNTRY").ToString(), hwTab("BENEF_BIC_CODE").ToString(), hwTab("IBAN_KEY").ToString()) Then
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LE_NUMERO_DE", "", p_hwdRjFile, p_strVirType.ToString())
                        p_blnError = True
                        Exit Sub
                    End If
                End If
            End If

            ' When m_iCtrlIdBankCpteBenef is 1, the bank identifier of a type "1" account is
            ' checked. The check uses the country, the IBAN key and the account number,
            ' concatenated in that order.
            If m_iCtrlIdBankCpteBenef = 1 AndAlso String.Compare(hwTab("BENEF_RIB_TYPE").ToString(), "1") = 0 AndAlso Not ValIbanIdBank("", hwTab("BENEF_BANK_COUNTRY").ToString(), hwTab("BENEF_BANK_COUNTRY") & hwTab("IBAN_KEY") & hwTab("BENEF_RIB"), p_oCmd) Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_ID_BANK_INVAL", "", p_hwdRjFile, p_strVirType.ToString())
                p_blnError = True
                Exit Sub
            End If

            ' When m_iCtrlCombiBicIban is 1, the same concatenated string and BENEF_BIC_CODE must
            ' form a valid pair for a type "1" account.
            If m_iCtrlCombiBicIban = 1 AndAlso String.Compare(hwTab("BENEF_RIB_TYPE").ToString(), "1") = 0 AndAlso Not ValCombiBicIban("", hwTab("BENEF_BANK_COUNTRY").ToString(), hwTab("BENEF_BANK_COUNTRY") & hwTab("IBAN_KEY") & hwTab("BENEF_RIB"), hwTab("BENEF_BIC_CODE").ToString(), p_oCmd) Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_COMB_BICIBAN_INVAL", "", p_hwdRjFile, p_strVirType.ToString())
                p_blnError = True
                Exit Sub
            End If

            'Contrôle da la devise du compte Débit
            strType = hwTab("DEVISE_ACCT").ToString()
            ' The account currency is optional, but a non-empty value must pass IsCurrencyCode.
            If Not String.IsNullOrEmpty(strType) Then
                If Not IsCurrencyCode(strType) Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_CODE_DEVISE", "", p_hwdRjFile, p_strVirType.ToString())
                    p_blnError = True
                    Exit Sub
                End If
            End If

            'Contrôle du Domiciliation
            strType = hwTab("DOM_ACCT").ToString()
            ' The domiciliation is capped at 24 characters.
            If (strType.Length > 24) Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_DO", "", p_hwdRjFile, p_strVirType.ToString())
                p_blnError = True
                Exit Sub
            End If


            ' The beneficiary is looked up by name within the current entity (VPNAME). No row
            ' means an insert. A found row means an update, and its RIB and VALIDTIERS are kept
            ' for the strict-mode comparison.
            sbSelectQuery.Append("SELECT BENEF_RIB,VALIDTIERS FROM DTSPAYBENEF WHERE BENEF_NAME = N'")
            sbSelectQuery.Append(hwTab("BENEF_NAME").ToString().Replace("'", "''"))
            sbSelectQuery.Append("' AND VPNAME = '")
            sbSelectQuery.Append(Entity_Name.Replace("'", "''"))
            sbSelectQuery.Append("'")
            p_oCmd.CommandText = sbSelectQuery.ToString()
            oRs = p_oCmd.Execute()
            If oRs.EOF Then
                blnInsert = True
            Else
                blnInsert = False
                ' When the stored RIB is null, the method uses an empty RIB and an authorisation
                ' value of "0" without reading VALIDTIERS.
                If oRs.Fields("BENEF_RIB").Value Is DBNull.Value Then
                    strBenefRib = ""
                    strAuthorisedBook = "0"
                Else
                    strBenefRib = oRs.Fields("BENEF_RIB").Value.ToString()
                    strAuthorisedBook = oRs.Fields("VALIDTIERS").Value.ToString()
                End If
            End If
            oRs.Close()
            oRs = Nothing
            sbSelectQuery.Remove(0, sbSelectQuery.Length)

            ' For a new beneficiary, VALIDTIERS is taken from the ACTIVETIERS import option for
            ' this entity, transaction kind and IDCAT, and is "1" when no option row exists.
            If blnInsert Then
                sbSelectQuery.Append("SELECT ACTIVETIERS FROM OPT_IMPORT2 where VPNAME='")
                sbSelectQuery.Append(Entity_Name.Replace("'", "''"))
                ' Maps the transfer kind to TYPETRANS: vdom to 2, vint to 3, vcom to 4, chq to 5,
                ' prelev to 6 and op to 7.
                If String.Compare(p_strVirType, "vdom") = 0 Then
                    sbSelectQuery.Append("' and TYPETRANS=2 and IDCAT=")
                ElseIf String.Compare(p_strVirType, "vint") = 0 Then
                    sbSelectQuery.Append("' and TYPETRANS=3 and IDCAT=")
                ElseIf String.Compare(p_strVirType, "vcom") = 0 Then
                    sbSelectQuery.Append("' and TYPETRANS=4 and IDCAT=")
                ElseIf String.Compare(p_strVirType, "chq") = 0 Then
                    sbSelectQuery.Append("' and TYPETRANS=5 and IDCAT=")
                ElseIf String.Compare(p_strVirType, "prelev") = 0 Then
                    sbSelectQuery.Append("' and TYPETRANS=6 and IDCAT=")
                ElseIf String.Compare(p_strVirType, "op") = 0 Then
                    sbSelectQuery.Append("' and TYPETRANS=7 and IDCAT=")
                End If
                sbSelectQuery.Append(p_hashVal("IDCAT").ToString())
                p_oCmd.CommandText = sbSelectQuery.ToString()
                oRs = p_oCmd.Execute()
                If Not oRs.EOF Then
                    hwTab("VALIDTIERS") = oRs.Fields("ACTIVETIERS").Value.ToString()
                Else
                    hwTab("VALIDTIERS") = "1"
                End If
                oRs.Close()
                oRs = Nothing
                sbSelectQuery.Remove(0, sbSelectQuery.Length)

                ' The status, user names and SOURCE "1" are set in hwTab before the enumeration so
                ' they are written as ordinary columns.
                hwTab("STATUS_ACTION") = "0"
                hwTab("STATUS_VUNAME") = User_Name
                hwTab("STATUS_FULLVUNAME") = FullUser_Name
                hwTab("SOURCE") = "1"
                ' A single pass over hwTab builds the column list and the value list together, so
                ' the two stay aligned whatever order the Hashtable enumerates in. IDTRSVIR,
                ' IDTRSVIRPROD, IDTRSOP, IBAN_KEY and IS_TIERS_OCC are left out of the insert.
                ide = hwTab.GetEnumerator()
                While ide.MoveNext()
                    If String.Compare(ide.Key.ToString(), BENEFIDTRSVIR) <> 0 AndAlso _
                       String.Compare(ide.Key.ToString(), "IDTRSVIRPROD") <> 0 AndAlso _
                       String.Compare(ide.Key.ToString(), "IDTRSOP") <> 0 AndAlso _
                       String.Compare(ide.Key.ToString(), "IBAN_KEY") <> 0 AndAlso _
                       String.Compare(ide.Key.ToString(), "IS_TIERS_OCC") <> 0 Then

                        strType = ""
                        ' A comma is added only before the second and later entries, so neither
                        ' list starts with a separator.
                        If sbField.Length = 0 Then
                            sbField.Append(ide.Key.ToString())
                        Else
                            sbField.Append(",")
                            sbField.Append(ide.Key.ToString())
                        End If
                        strType = ide.Value.ToString()
                        ' The value is appended as it stands after FormatValue is called with the
                        ' column's type from hRecptType.
                        FormatValue(strType, hRecptType(ide.Key.ToString()).ToString())
                        If sbValue.Length = 0 Then
                            sbValue.Append(strType.ToString())
                        Else
                            sbValue.Append(",")
                            sbValue.Append(strType.ToString())
                        End If
                    End If
                End While
                sbSelectQuery.Append(" INSERT INTO DTSPAYBENEF (")
                sbSelectQuery.Append(sbField.ToString())
                sbSelectQuery.Append(") VALUES (")
                sbSelectQuery.Append(sbValue)
                sbSelectQuery.Append(")")
            Else
                ' For an existing beneficiary, the strict mode decides how VALIDTIERS is written.
                blnCptModeStrict = m_GetModeStrict(p_oCmd)

                If blnCptModeStrict Then
                    ' In strict mode, a changed account number resets the stored authorisation to
                    ' "0". For example, stored RIB "123" with authorisation "1" and an incoming
                    ' "456" writes "0", while an unchanged RIB keeps "1".
                    If String.Compare(strBenefRib, hwTab("BENEF_RIB").ToString()) <> 0 Then
                        strAuthorisedBook = "0"
                    End If
                End If
                ' The update sets STATUS_ACTION to "3" instead of the insert's "0". The SET list
                ' leaves out BENEF_NAME and SOURCE, along with the keys excluded from the insert.
                hwTab("STATUS_ACTION") = "3"
                hwTab("STATUS_VUNAME") = User_Name
                hwTab("STATUS_FULLVUNAME") = FullUser_Name
                ide = hwTab.GetEnumerator()
                While ide.MoveNext()
                    If String.Compare(ide.Key.ToString(), BENEFIDTRSVIR) <> 0 AndAlso _
                       String.Compare(ide.Key.ToString(), "BENEF_NAME") <> 0 AndAlso _
                       String.Compare(ide.Key.ToString(), "SOURCE") <> 0 AndAlso _
                       String.Compare(ide.Key.ToString(), "IDTRSVIRPROD") <> 0 AndAlso _
                       String.Compare(ide.Key.ToString(), "IDTRSOP") <> 0 AndAlso _
                       String.Compare(ide.Key.ToString(), "IBAN_KEY") <> 0 AndAlso _
                       String.Compare(ide.Key.ToString(), "IS_TIERS_OCC") <> 0 Then
                        ' Outside strict mode, VALIDTIERS is left out of the SET list, so the
                        ' stored value stays as it is.
                        If Not blnCptModeStrict Then
                            If String.Compare(ide.Key.ToString(), "VALIDTIERS") <> 0 Then
                                strType = ide.Value.ToString()
                                FormatValue(strType, hRecptType(ide.Key.ToString()).ToString())
                                If sbValue.Length = 0 Then
                                    sbValue.Append(ide.Key.ToString())
                                    sbValue.Append("=")
                                    sbValue.Append(strType.ToString())
                                Else
                                    sbValue.Append(",")
                                    sbValue.Append(ide.Key.ToString())
                                    sbValue.Append("=")
                                    sbValue.Append(strType.ToString())
                                End If
                            End If
                        Else
                            ' In strict mode, VALIDTIERS is written from the value read from
                            ' DTSPAYBENEF, possibly reset, and not from the staging row.
                            If String.Compare(ide.Key.ToString(), "VALIDTIERS") = 0 Then
                                If sbValue.Length = 0 Then
                                    sbValue.Append(ide.Key.ToString())
                                    sbValue.Append("=")
                                    sbValue.Append(strAuthorisedBook)
                                Else
                                    sbValue.Append(",")
                                    sbValue.Append(ide.Key.ToString())
                                    sbValue.Append("=")
                                    sbValue.Append(strAuthorisedBook)
                                End If
                            Else
                                strType = ide.Value.ToString()
                                FormatValue(strType, hRecptType(ide.Key.ToString()).ToString())
                                If sbValue.Length = 0 Then
                                    sbValue.Append(ide.Key.ToString())
                                    sbValue.Append("=")
                                    sbValue.Append(strType.ToString())
                                Else
                                    sbValue.Append(",")
                                    sbValue.Append(ide.Key.ToString())
                                    sbValue.Append("=")
                                    sbValue.Append(strType.ToString())
                                End If
                            End If
                        End If
                    End If
                End While

                ' "SOURCE = SOURCE" leaves the stored SOURCE unchanged and gives a first
                ' assignment that the built list follows after a comma. The WHERE clause repeats
                ' the name and entity filter of the lookup.
                sbSelectQuery.Append(" UPDATE DTSPAYBENEF SET SOURCE = SOURCE,")
                sbSelectQuery.Append(sbValue.ToString())
                sbSelectQuery.Append(" WHERE BENEF_NAME = N'")
                sbSelectQuery.Append(hwTab("BENEF_NAME").ToString().Replace("'", "''"))
                sbSelectQuery.Append("' AND VPNAME = '")
                sbSelectQuery.Append(Entity_Name.Replace("'", "''"))
                sbSelectQuery.Append("'")

            End If
            ' Runs the INSERT or UPDATE built above without requesting a result set.
            p_oCmd.CommandText = sbSelectQuery.ToString()
            p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

            ' Reached only when every check passed and the write succeeded. The conversion flag
            ' tells the report whether an IBAN conversion was made.
            m_GenXmlRptBenefSuccess(hwTab, p_hwdRptFile, p_i, p_strVirType, iCtrlIBANKeyAccount, 0)

        Catch excpt As Exception
            ' Releases any open recordset before raising the error again as a COM exception with
            ' the "[3009]" prefix.
            FreeDbContext(oRs, Nothing, Nothing, 0)
            ide = Nothing
            ' WriteStackTrace is shared state. Only the first exception after the flag is set
            ' includes the stack trace, wrapped in "<!--" and "-->", and later exceptions carry
            ' just the message.
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[3009]" + excpt.Message + "<!--" + excpt.StackTrace + "-->")
            Else
                RaiseComException("[3009]" + excpt.Message)
            End If
        Finally
            ' Drops the references to the builders and hashtables on every exit path, including
            ' each early Exit Sub after a rejection.
            strBenefRib = Nothing
            strAuthorisedBook = Nothing
            sbSelectQuery = Nothing
            sbValue = Nothing
            sbField = Nothing
            hwTab = Nothing
            hRecptType = Nothing
            ide = Nothing
        End Try

    End Sub

End Class
