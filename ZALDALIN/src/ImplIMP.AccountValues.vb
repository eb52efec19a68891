' These methods fill hashtables of column values, and parallel hashtables of column type names,
' from a payment XML document, covering the debited account, the credited account and the payee's
' bank. Each method works in one of two modes: a value table that already holds entries is only
' refreshed through SetTagValue, while an empty one is filled key by key, each key's type is
' recorded, and fixed defaults are added. Both modes then run the same normalisation and checks on
' the collected values, with extra checks for files whose m_strFileOriFormat is "JSON". Any
' failure is re-raised through RaiseComException with a numeric prefix, and the shared
' WriteStackTrace flag decides whether a stack trace is appended.
Imports System.Collections
Imports System.Xml
Imports System.Xml.XPath
Imports Sage.FCS.Client
Imports System.IO.File
Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports DTSCOMMONPAY.Utilities
Imports DTSCOMMONPAY.XMLParser
Imports DTSCOMMONPAY.Partys_DAO
Imports DTSCOMMONPAY.PayActions
Imports DTSCOMMONPAY.PayVirement
Imports DTSCOMMONPAY.PayPrelevement
Imports FCSINTERFACEImpl
Imports Microsoft.JScript.Vsa
Imports Microsoft.JScript
Imports DTSCOMMONPAY.Bank_DAO
Imports DTSCOMMONPAY.PayFees

Partial Public Class ImplIMP
    Inherits BASE

    Private Sub m_GetFeesCpteValue(ByRef p_oHashFeesCpteValue As Hashtable, ByRef p_objXmlDoc As XPathNavigator, ByRef p_oHashFeesCpteType As Hashtable)

    End Sub

    ''' <summary>
    ''' Fills the debited-account tables from the parties section of the payment XML, then sets the
    ''' account name to the account number, maps the account format to a numeric code and defaults
    ''' the currency to EUR. The tables are passed ByRef, so the caller keeps them and can pass the
    ''' same pair back to refresh them.
    ''' </summary>
    Private Sub m_GetCptePayorValue(ByRef p_oHashCptePayorValue As Hashtable, ByRef p_objXmlDoc As System.Xml.XPath.XPathNavigator, ByRef p_oHashCptePayorType As Hashtable)
        Try
            ' A value table that already has entries is treated as filled on an earlier call, so
            ' only the XML-read values are refreshed (last argument True) and the type table is
            ' left alone.
            If p_oHashCptePayorValue.Count > 0 Then
                SetTagValue(p_oHashCptePayorValue, "VPNAME", "//payment_list/payment/parties/payor_name", p_objXmlDoc, True)
                SetTagValue(p_oHashCptePayorValue, "COMPTE", "//payment_list/payment/parties/debited_account", p_objXmlDoc, True)
                SetTagValue(p_oHashCptePayorValue, "DEVISE", "//payment_list/payment/parties/debited_account_infos/debited_account_acctcurrency", p_objXmlDoc, True)
                SetTagValue(p_oHashCptePayorValue, "EMETTEUR", "//payment_list/payment/parties/debited_account_infos/debited_account_issuerid", p_objXmlDoc, True)
                SetTagValue(p_oHashCptePayorValue, "FORMAT_COMPTE", "//payment_list/payment/parties/debited_account_infos/debited_account_accttype", p_objXmlDoc, True)
                SetTagValue(p_oHashCptePayorValue, "REFERENCE_NUMBER", "//payment_list/payment/parties/debited_account_infos/debited_account_referencenumber", p_objXmlDoc, True)
                SetTagValue(p_oHashCptePayorValue, "IDCLIENT", "//payment_list/payment/parties/debited_account_infos/debited_account_idcustomer", p_objXmlDoc, True)
                SetTagValue(p_oHashCptePayorValue, "IBAN_KEY", "//payment_list/payment/parties/debited_account_infos/debited_account_IBANkey", p_objXmlDoc, True)
                SetTagValue(p_oHashCptePayorValue, "CODEAGENCE", "//payment_list/payment/parties/payor_bank/payor_bank_bic", p_objXmlDoc, True)
            Else
                ' First fill: every key is read with the last argument False and its type is added
                ' right after it. The type table must be empty as well, because Hashtable.Add
                ' throws on a key that is already present.
                SetTagValue(p_oHashCptePayorValue, "VPNAME", "//payment_list/payment/parties/payor_name", p_objXmlDoc, False)
                p_oHashCptePayorType.Add("VPNAME", "STRING")
                SetTagValue(p_oHashCptePayorValue, "COMPTE", "//payment_list/payment/parties/debited_account", p_objXmlDoc, False)
                p_oHashCptePayorType.Add("COMPTE", "STRING")
                SetTagValue(p_oHashCptePayorValue, "DEVISE", "//payment_list/payment/parties/debited_account_infos/debited_account_acctcurrency", p_objXmlDoc, False)
                p_oHashCptePayorType.Add("DEVISE", "STRING")
                SetTagValue(p_oHashCptePayorValue, "EMETTEUR", "//payment_list/payment/parties/debited_account_infos/debited_account_issuerid", p_objXmlDoc, False)
                p_oHashCptePayorType.Add("EMETTEUR", "STRING")
                SetTagValue(p_oHashCptePayorValue, "FORMAT_COMPTE", "//payment_list/payment/parties/debited_account_infos/debited_account_accttype", p_objXmlDoc, False)
                p_oHashCptePayorType.Add("FORMAT_COMPTE", "STRING")
                SetTagValue(p_oHashCptePayorValue, "REFERENCE_NUMBER", "//payment_list/payment/parties/debited_account_infos/debited_account_referencenumber", p_objXmlDoc, False)
                p_oHashCptePayorType.Add("REFERENCE_NUMBER", "STRING")
                SetTagValue(p_oHashCptePayorValue, "IDCLIENT", "//payment_list/payment/parties/debited_account_infos/debited_account_idcustomer", p_objXmlDoc, False)
                p_oHashCptePayorType.Add("IDCLIENT", "STRING")
                SetTagValue(p_oHashCptePayorValue, "IBAN_KEY", "//payment_list/payment/parties/debited_account_infos/debited_account_IBANkey", p_objXmlDoc, False)
                p_oHashCptePayorType.Add("IBAN_KEY", "STRING")
                SetTagValue(p_oHashCptePayorValue, "CODEAGENCE", "//payment_list/payment/parties/payor_bank/payor_bank_bic", p_objXmlDoc, False)
                p_oHashCptePayorType.Add("CODEAGENCE", "STRING")
                ' These defaults are only added on first fill; a refresh keeps whatever values
                ' they already hold. NOM_COMPTE starts empty and is overwritten just after the
                ' branch.
                p_oHashCptePayorValue.Add("NOM_COMPTE", "")
                p_oHashCptePayorType.Add("NOM_COMPTE", "STRING")
                p_oHashCptePayorValue.Add("COMPTE_ACTIF", "1")
                p_oHashCptePayorType.Add("COMPTE_ACTIF", "INTEGER")
                p_oHashCptePayorValue.Add("NON_CONTROLE", "0")
                p_oHashCptePayorType.Add("NON_CONTROLE", "INTEGER")
                p_oHashCptePayorValue.Add("CPTEFILEECLATE", "0")
                p_oHashCptePayorType.Add("CPTEFILEECLATE", "INTEGER")
                p_oHashCptePayorValue.Add("CPTECOPYBD", "0")
                p_oHashCptePayorType.Add("CPTECOPYBD", "INTEGER")
                p_oHashCptePayorValue.Add("AS_TRANSITION_CPTE", "0")
                p_oHashCptePayorType.Add("AS_TRANSITION_CPTE", "INTEGER")
                p_oHashCptePayorValue.Add("ACTIONUSER", "$SYSTEM$")
                p_oHashCptePayorType.Add("ACTIONUSER", "STRING")
            End If

            ' Runs on both paths, so the account name always ends up equal to the account number
            ' read from the XML.
            p_oHashCptePayorValue("NOM_COMPTE") = p_oHashCptePayorValue("COMPTE")

            ' A blank or whitespace-only account number stops processing here, after the name has
            ' already been copied.
            If String.IsNullOrWhiteSpace(p_oHashCptePayorValue("COMPTE").ToString()) Then
                RaiseComException("CreditorAcctId is missing.")
            End If

            ' String.Compare here is case-sensitive, so only the exact spellings "IBAN", "Local"
            ' and "BBAN" are mapped, for example "IBAN" becomes "2" and "Local" becomes "0". Any
            ' other value, including "iban", is left as it is for non-JSON files and rejected for
            ' JSON files.
            If String.Compare(p_oHashCptePayorValue("FORMAT_COMPTE").ToString(), "IBAN") = 0 OrElse String.Compare(p_oHashCptePayorValue("FORMAT_COMPTE").ToString(), "Local") = 0 OrElse String.Compare(p_oHashCptePayorValue("FORMAT_COMPTE").ToString(), "BBAN") = 0 Then
                Select Case p_oHashCptePayorValue("FORMAT_COMPTE").ToString()
                    Case "Local"
                        p_oHashCptePayorValue("FORMAT_COMPTE") = "0"
                    Case "IBAN"
                        p_oHashCptePayorValue("FORMAT_COMPTE") = "2"
                    Case "BBAN"
                        p_oHashCptePayorValue("FORMAT_COMPTE") = "1"
                End Select
            Else
                If m_strFileOriFormat = "JSON" Then
                    RaiseComException("CreditorAcctType is incorrect.")
                End If
            End If

            ' A blank currency falls back to "EUR"; a non-blank value is kept exactly as read.
            If String.IsNullOrWhiteSpace(p_oHashCptePayorValue("DEVISE").ToString()) Then
                p_oHashCptePayorValue("DEVISE") = "EUR"
            End If
        Catch p_objErr As Exception
            ' The first error raised while WriteStackTrace is False carries the stack trace
            ' wrapped in "<!--" and "-->" and sets the flag. Later errors carry only the prefixed
            ' message, so at most one trace is appended while the flag stays set.
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[2025]" & p_objErr.Message & "<!--" & p_objErr.StackTrace & "-->")
            Else
                RaiseComException("[2025]" & p_objErr.Message)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Fills the credited-account tables from the payee section of the payment XML. It only does so
    ''' when p_strVirType is exactly "vts" or "prelev"; for any other type, both tables are returned
    ''' unchanged and no check runs.
    ''' </summary>
    Private Sub m_GetCptePayeeValue(ByRef p_oHashCptePayeeValue As Hashtable, ByRef p_objXmlDoc As System.Xml.XPath.XPathNavigator, ByRef p_oHashCptePayeeType As Hashtable, _
                          ByVal p_strVirType As String)
        Try
            If String.Compare(p_strVirType, "vts") = 0 OrElse String.Compare(p_strVirType, "prelev") = 0 Then

                ' Same two modes as the debited account: a non-empty value table is only refreshed
                ' from the XML, and an empty one is filled along with its type table.
                If p_oHashCptePayeeValue.Count > 0 Then
                    SetTagValue(p_oHashCptePayeeValue, "VPNAME", "//payment_list/payment/parties/payee/identification/payee_name", p_objXmlDoc, True)
                    SetTagValue(p_oHashCptePayeeValue, "FORMAT_COMPTE", "//payment_list/payment/parties/payee/payee_account/identifier_type", p_objXmlDoc, True)
                    SetTagValue(p_oHashCptePayeeValue, "IBAN_KEY", "//payment_list/payment/parties/payee/payee_account/IBAN_key", p_objXmlDoc, True)
                    SetTagValue(p_oHashCptePayeeValue, "COMPTE", "//payment_list/payment/parties/payee/payee_account/local_account_identifier", p_objXmlDoc, True)
                    SetTagValue(p_oHashCptePayeeValue, "DEVISE", "//payment_list/payment/parties/payee/payee_account/currency_code", p_objXmlDoc, True)
                    SetTagValue(p_oHashCptePayeeValue, "CODEAGENCE", "//payment_list/payment/parties/payee/payee_bank/BIC_code", p_objXmlDoc, True)
                Else
                    SetTagValue(p_oHashCptePayeeValue, "VPNAME", "//payment_list/payment/parties/payee/identification/payee_name", p_objXmlDoc, False)
                    p_oHashCptePayeeType.Add("VPNAME", "STRING")

                    SetTagValue(p_oHashCptePayeeValue, "FORMAT_COMPTE", "//payment_list/payment/parties/payee/payee_account/identifier_type", p_objXmlDoc, False)
                    ' Here FORMAT_COMPTE is typed INTEGER, while the debited account types it
                    ' STRING. The normalisation below turns the recognised formats into the digit
                    ' strings "0", "1" or "2".
                    p_oHashCptePayeeType.Add("FORMAT_COMPTE", "INTEGER")

                    SetTagValue(p_oHashCptePayeeValue, "IBAN_KEY", "//payment_list/payment/parties/payee/payee_account/IBAN_key", p_objXmlDoc, False)
                    p_oHashCptePayeeType.Add("IBAN_KEY", "STRING")

                    SetTagValue(p_oHashCptePayeeValue, "COMPTE", "//payment_list/payment/parties/payee/payee_account/local_account_identifier", p_objXmlDoc, False)
                    p_oHashCptePayeeType.Add("COMPTE", "STRING")

                    SetTagValue(p_oHashCptePayeeValue, "DEVISE", "//payment_list/payment/parties/payee/payee_account/currency_code", p_objXmlDoc, False)
                    p_oHashCptePayeeType.Add("DEVISE", "STRING")

                    SetTagValue(p_oHashCptePayeeValue, "CODEAGENCE", "//payment_list/payment/parties/payee/payee_bank/BIC_code", p_objXmlDoc, False)
                    p_oHashCptePayeeType.Add("CODEAGENCE", "STRING")

                    ' Defaults added only on first fill; NOM_COMPTE is replaced with the account
                    ' number right after the branch.
                    p_oHashCptePayeeValue.Add("NOM_COMPTE", "")
                    p_oHashCptePayeeType.Add("NOM_COMPTE", "STRING")

                    p_oHashCptePayeeValue.Add("COMPTE_ACTIF", "1")
                    p_oHashCptePayeeType.Add("COMPTE_ACTIF", "INTEGER")

                    p_oHashCptePayeeValue.Add("NON_CONTROLE", "0")
                    p_oHashCptePayeeType.Add("NON_CONTROLE", "INTEGER")

                    p_oHashCptePayeeValue.Add("CPTEFILEECLATE", "0")
                    p_oHashCptePayeeType.Add("CPTEFILEECLATE", "INTEGER")

                    p_oHashCptePayeeValue.Add("CPTECOPYBD", "0")
                    p_oHashCptePayeeType.Add("CPTECOPYBD", "INTEGER")

                    p_oHashCptePayeeValue.Add("AS_TRANSITION_CPTE", "0")
                    p_oHashCptePayeeType.Add("AS_TRANSITION_CPTE", "INTEGER")

                    p_oHashCptePayeeValue.Add("ACTIONUSER", "$SYSTEM$")
                    p_oHashCptePayeeType.Add("ACTIONUSER", "STRING")
                End If

                ' As for the debited account, the account name is always set to the account
                ' number, whichever branch ran.
                p_oHashCptePayeeValue("NOM_COMPTE") = p_oHashCptePayeeValue("COMPTE")

                ' A blank credited account number stops processing here.
                If String.IsNullOrWhiteSpace(p_oHashCptePayeeValue("COMPTE").ToString()) Then
                    RaiseComException("CreditorAcctId is missing.")
                End If

                ' Case-sensitive mapping, as for the debited account: "Local" gives "0", "BBAN"
                ' gives "1" and "IBAN" gives "2". An unrecognised value is kept for non-JSON files
                ' and raises an error for JSON files.
                If String.Compare(p_oHashCptePayeeValue("FORMAT_COMPTE").ToString(), "IBAN") = 0 OrElse String.Compare(p_oHashCptePayeeValue("FORMAT_COMPTE").ToString(), "Local") = 0 OrElse String.Compare(p_oHashCptePayeeValue("FORMAT_COMPTE").ToString(), "BBAN") = 0 Then
                    Select Case p_oHashCptePayeeValue("FORMAT_COMPTE").ToString()
                        Case "Local"
                            p_oHashCptePayeeValue("FORMAT_COMPTE") = "0"
                        Case "IBAN"
                            p_oHashCptePayeeValue("FORMAT_COMPTE") = "2"
                        Case "BBAN"
                            p_oHashCptePayeeValue("FORMAT_COMPTE") = "1"
                    End Select
                Else
                    If m_strFileOriFormat = "JSON" Then
                        RaiseComException("CreditorAcctType is incorrect.")
                    End If
                End If

                ' An empty or whitespace currency code is replaced with "EUR".
                If String.IsNullOrWhiteSpace(p_oHashCptePayeeValue("DEVISE").ToString()) Then
                    p_oHashCptePayeeValue("DEVISE") = "EUR"
                End If

            End If

        Catch p_objErr As Exception
            ' Same reporting scheme as the debited account but with the prefix [2024], sharing the
            ' same WriteStackTrace flag, so whichever method fails first is the one that gets the
            ' stack trace.
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[2024]" & p_objErr.Message & "<!--" & p_objErr.StackTrace & "-->")
            Else
                RaiseComException("[2024]" & p_objErr.Message)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Fills the payee bank tables from the payee_bank and payee_account nodes, limited like the
    ''' credited account to the "vts" and "prelev" transfer types. It then normalises the
    ''' other-identifier type, copies the BIC into CODEAGENCE and, for JSON files, checks the BIC
    ''' length and derives LIBBANK from it.
    ''' </summary>
    Private Sub m_GetAgencePayeeValue(ByRef p_oHashAgencePayeeValue As Hashtable, ByRef p_objXmlDoc As System.Xml.XPath.XPathNavigator, ByRef p_oHashAgencePayeeType As Hashtable, _
                                      ByVal p_strVirType As String)
        Try
            If String.Compare(p_strVirType, "vts") = 0 OrElse String.Compare(p_strVirType, "prelev") = 0 Then

                ' A table that already has entries is only refreshed from the XML. CODEAGENCE,
                ' LIBBANK, VPNAME_ORIGIN and VISIBILITY are not read here, so they keep their
                ' earlier values until the steps below overwrite them.
                If p_oHashAgencePayeeValue.Count > 0 Then
                    SetTagValue(p_oHashAgencePayeeValue, "LIBAGENCE", "//payment_list/payment/parties/payee/payee_bank/bank_name", p_objXmlDoc, True)
                    SetTagValue(p_oHashAgencePayeeValue, "TYPE_AUTRE_IDENT", "//payment_list/payment/parties/payee/payee_bank/other_identifier_type", p_objXmlDoc, True)
                    SetTagValue(p_oHashAgencePayeeValue, "IDAGENCE_OTHER", "//payment_list/payment/parties/payee/payee_bank/other_identifier", p_objXmlDoc, True)
                    SetTagValue(p_oHashAgencePayeeValue, "ADRESSE1", "//payment_list/payment/parties/payee/payee_bank/address", p_objXmlDoc, True)
                    SetTagValue(p_oHashAgencePayeeValue, "ADRESSE2", "//payment_list/payment/parties/payee/payee_bank/address2", p_objXmlDoc, True)
                    SetTagValue(p_oHashAgencePayeeValue, "CODEPOSTAL", "//payment_list/payment/parties/payee/payee_bank/postal_code", p_objXmlDoc, True)
                    SetTagValue(p_oHashAgencePayeeValue, "ADRESSE3", "//payment_list/payment/parties/payee/payee_bank/town", p_objXmlDoc, True)
                    SetTagValue(p_oHashAgencePayeeValue, "CODEPAYS", "//payment_list/payment/parties/payee/payee_bank/country_code", p_objXmlDoc, True)
                    SetTagValue(p_oHashAgencePayeeValue, "IDBIC", "//payment_list/payment/parties/payee/payee_bank/BIC_code", p_objXmlDoc, True)
                    SetTagValue(p_oHashAgencePayeeValue, "ETAT", "//payment_list/payment/parties/payee/payee_bank/state", p_objXmlDoc, True)
                    SetTagValue(p_oHashAgencePayeeValue, "DOMICILIATION", "//payment_list/payment/parties/payee/payee_account/domiciliation", p_objXmlDoc, True)
                Else
                    ' First fill: each XML-backed key gets its type added right after it.
                    ' TYPE_AUTRE_IDENT is typed INTEGER because it is turned into a code below.
                    SetTagValue(p_oHashAgencePayeeValue, "LIBAGENCE", "//payment_list/payment/parties/payee/payee_bank/bank_name", p_objXmlDoc, False)
                    p_oHashAgencePayeeType.Add("LIBAGENCE", "STRING")

                    SetTagValue(p_oHashAgencePayeeValue, "TYPE_AUTRE_IDENT", "//payment_list/payment/parties/payee/payee_bank/other_identifier_type", p_objXmlDoc, False)
                    p_oHashAgencePayeeType.Add("TYPE_AUTRE_IDENT", "INTEGER")

                    SetTagValue(p_oHashAgencePayeeValue, "IDAGENCE_OTHER", "//payment_list/payment/parties/payee/payee_bank/other_identifier", p_objXmlDoc, False)
                    p_oHashAgencePayeeType.Add("IDAGENCE_OTHER", "STRING")

                    SetTagValue(p_oHashAgencePayeeValue, "ADRESSE1", "//payment_list/payment/parties/payee/payee_bank/address", p_objXmlDoc, False)
                    p_oHashAgencePayeeType.Add("ADRESSE1", "STRING")

                    SetTagValue(p_oHashAgencePayeeValue, "ADRESSE2", "//payment_list/payment/parties/payee/payee_bank/address2", p_objXmlDoc, False)
                    p_oHashAgencePayeeType.Add("ADRESSE2", "STRING")

                    SetTagValue(p_oHashAgencePayeeValue, "CODEPOSTAL", "//payment_list/payment/parties/payee/payee_bank/postal_code", p_objXmlDoc, False)
                    p_oHashAgencePayeeType.Add("CODEPOSTAL", "STRING")

                    SetTagValue(p_oHashAgencePayeeValue, "ADRESSE3", "//payment_list/payment/parties/payee/payee_bank/town", p_objXmlDoc, False)
                    p_oHashAgencePayeeType.Add("ADRESSE3", "STRING")

                    SetTagValue(p_oHashAgencePayeeValue, "CODEPAYS", "//payment_list/payment/parties/payee/payee_bank/country_code", p_objXmlDoc, False)
                    p_oHashAgencePayeeType.Add("CODEPAYS", "STRING")

                    SetTagValue(p_oHashAgencePayeeValue, "IDBIC", "//payment_list/payment/parties/payee/payee_bank/BIC_code", p_objXmlDoc, False)
                    p_oHashAgencePayeeType.Add("IDBIC", "STRING")

                    SetTagValue(p_oHashAgencePayeeValue, "ETAT", "//payment_list/payment/parties/payee/payee_bank/state", p_objXmlDoc, False)
                    p_oHashAgencePayeeType.Add("ETAT", "STRING")

                    SetTagValue(p_oHashAgencePayeeValue, "DOMICILIATION", "//payment_list/payment/parties/payee/payee_account/domiciliation", p_objXmlDoc, False)
                    p_oHashAgencePayeeType.Add("DOMICILIATION", "STRING")

                    ' CODEAGENCE and LIBBANK start empty and are filled after the branch.
                    ' VPNAME_ORIGIN takes the current Entity_Name, and VISIBILITY starts at "1".
                    p_oHashAgencePayeeValue.Add("CODEAGENCE", "")
                    p_oHashAgencePayeeType.Add("CODEAGENCE", "STRING")

                    p_oHashAgencePayeeValue.Add("LIBBANK", "")
                    p_oHashAgencePayeeType.Add("LIBBANK", "STRING")

                    p_oHashAgencePayeeValue.Add("VPNAME_ORIGIN", Entity_Name)
                    p_oHashAgencePayeeType.Add("VPNAME_ORIGIN", "STRING")

                    p_oHashAgencePayeeValue.Add("VISIBILITY", "1")
                    p_oHashAgencePayeeType.Add("VISIBILITY", "INTEGER")
                End If

                ' A missing other-identifier type becomes "0"; any other value is replaced by the
                ' result of TranslateOtherIdentifierType. On a refresh this applies to the raw
                ' value just re-read from the XML.
                If String.IsNullOrWhiteSpace(p_oHashAgencePayeeValue("TYPE_AUTRE_IDENT").ToString()) Then
                    p_oHashAgencePayeeValue("TYPE_AUTRE_IDENT") = "0"
                Else
                    p_oHashAgencePayeeValue("TYPE_AUTRE_IDENT") = TranslateOtherIdentifierType(p_oHashAgencePayeeValue("TYPE_AUTRE_IDENT").ToString())
                End If

                ' CODEAGENCE always mirrors IDBIC, on both paths and whatever the file format.
                p_oHashAgencePayeeValue("CODEAGENCE") = p_oHashAgencePayeeValue("IDBIC")

                ' The BIC checks and LIBBANK are only applied to JSON-origin files; for other
                ' formats, LIBBANK keeps its empty default or its earlier value.
                If m_strFileOriFormat = "JSON" Then
                    If String.IsNullOrWhiteSpace(p_oHashAgencePayeeValue("CODEAGENCE").ToString()) Then
                        RaiseComException("CreditorAgtBIC is missing.")
                    Else
                        ' The BIC length decides LIBBANK. An 11-character code such as
                        ' "AAAABBCCXXX" gives its first eight characters "AAAABBCC", an
                        ' 8-character code is copied whole, and any other length raises an error.
                        Select Case p_oHashAgencePayeeValue("CODEAGENCE").ToString().Length
                            Case 11
                                p_oHashAgencePayeeValue("LIBBANK") = p_oHashAgencePayeeValue("CODEAGENCE").ToString().Substring(0, 8)
                            Case 8
                                p_oHashAgencePayeeValue("LIBBANK") = p_oHashAgencePayeeValue("CODEAGENCE")
                            Case Else
                                RaiseComException("CreditorAgtBIC is incorrect.")
                        End Select

                    End If
                End If
            End If
        Catch p_objErr As Exception
            ' Errors from the payee bank step use the prefix [2023] and the same one-time
            ' stack-trace rule through WriteStackTrace.
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[2023]" & p_objErr.Message & "<!--" & p_objErr.StackTrace & "-->")
            Else
                RaiseComException("[2023]" & p_objErr.Message)
            End If
        End Try
    End Sub

End Class
