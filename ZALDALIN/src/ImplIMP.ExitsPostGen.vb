' Records post-generation exit entries in the EXITSPOSTGEN transcodage table and handles the
' referential data of one imported payment. Both m_SetExitsPostGen overloads open the transcodage
' store on Dsn_Fi and build the key bank|parties|profile. They create the correspondence only when
' the table exists and the key is new, storing PaySendFilePostGen either as is or with its
' placeholders filled. m_ManageReferential first reads every party group from the payment XML into
' value and type hashtables, then checks the mandate against the payor and payee for direct
' debits, then writes each group whose XML node is present through m_SetReferential. Both report
' failures through RaiseComException, and the shared WriteStackTrace flag decides whether the
' stack trace is appended.
Option Strict Off
Option Explicit On
Imports System.Text
Imports TranscodageLib
Imports System.Xml.XPath
Imports ADODB
Imports System.IO.File

Partial Public Class ImplIMP
    Inherits BASE
#Region " Implémentation de l'import "

#Region " Exportation des  fichiers complétés "
    ''' <summary>
    ''' Stores the PaySendFilePostGen text unchanged as the correspondence value, so any
    ''' placeholders in it stay as written; the seven-argument overload is the one that fills them.
    ''' </summary>
    Private Sub m_SetExitsPostGen(ByVal p_strBank As String, ByVal p_strParties As String, ByVal p_strProfile As String)
        Dim oT As TranscodageLib.CTranscodage = New TranscodageLib.CTranscodage
        Dim sCode As String = ""

        Try

            ' The store must be opened on Dsn_Fi before TableExists, CorrespondanceExists or
            ' CorrespondanceCreate are called on it.
            oT.Open(Dsn_Fi)

            ' A positive result counts as the table being present; otherwise nothing is written
            ' and only a debug message is printed.
            If oT.TableExists("EXITSPOSTGEN") > 0 Then
                ' The key joins the three parts with pipes, e.g. bank "B1", parties "P" and
                ' profile "X" give "B1|P|X"; both overloads build the same key, so they share
                ' entries.
                sCode = p_strBank & "|" & p_strParties & "|" & p_strProfile
                ' An existing entry is left untouched, so a later change to PaySendFilePostGen
                ' never reaches a key that is already stored.
                If oT.CorrespondanceExists("EXITSPOSTGEN", sCode) > 0 Then
                    If Debug Then
                        Console.WriteLine("Transcodage Table 'EXITSPOSTGEN' correspondance [{0}] already exist.", sCode)
                    End If
                Else

                    oT.CorrespondanceCreate(User_Name, "EXITSPOSTGEN", sCode, If(String.IsNullOrWhiteSpace(PaySendFilePostGen), "", PaySendFilePostGen))

                End If
            Else
                If Debug Then
                    Console.WriteLine("Transcodage Table 'EXITSPOSTGEN' does not exist.")
                End If
            End If

        Catch ex As Exception
            ' WriteStackTrace is shared state and is set before raising, so only the first failure
            ' seen while it is False carries the stack trace, wrapped in an HTML comment; later
            ' failures send just the message with code 2035.
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[2035]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[2035]" & ex.Message)
            End If
        Finally
            oT = Nothing
            sCode = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Same lookup-then-create rule as the three-argument overload, but the stored text has its
    ''' @...@ placeholders replaced by the protocol, client, bank, service and cloud URL before
    ''' saving.
    ''' </summary>
    Private Sub m_SetExitsPostGen(ByVal p_strBank As String, ByVal p_strParties As String, ByVal p_strProfile As String, ByVal p_strService As String, ByVal p_strProtocol As String, ByVal p_strClient As String, ByVal p_strCloudPartnerUrl As String)
        Dim oT As TranscodageLib.CTranscodage = New TranscodageLib.CTranscodage
        Dim sCode As String = ""

        Try

            oT.Open(Dsn_Fi)

            If oT.TableExists("EXITSPOSTGEN") > 0 Then
                ' Service, protocol, client and URL are not part of the key, so two calls that
                ' differ only in them hit the same entry and the first call's text is the one
                ' kept.
                sCode = p_strBank & "|" & p_strParties & "|" & p_strProfile
                If oT.CorrespondanceExists("EXITSPOSTGEN", sCode) > 0 Then
                    If Debug Then
                        Console.WriteLine("Transcodage Table 'EXITSPOSTGEN' correspondance [{0}] already exist.", sCode)
                    End If
                Else
                    Dim template As String = PaySendFilePostGen

                    ' Blank or whitespace-only text is stored as an empty string with no
                    ' substitution.
                    If String.IsNullOrWhiteSpace(template) Then
                        template = ""
                    Else
                        ' Each Replace swaps every occurrence, and a Nothing argument removes the
                        ' placeholder. Example: "@partner_name@/@service_name@" with bank "B1" and
                        ' service "S" becomes "B1/S".
                        template = template.Replace("@protocol_name@", p_strProtocol)
                        template = template.Replace("@client_name@", p_strClient)
                        template = template.Replace("@partner_name@", p_strBank)
                        template = template.Replace("@service_name@", p_strService)
                        template = template.Replace("@baseurl_of_srp_service@", p_strCloudPartnerUrl)
                    End If

                    oT.CorrespondanceCreate(User_Name, "EXITSPOSTGEN", sCode, template)
                End If
            Else
                If Debug Then
                    Console.WriteLine("Transcodage Table 'EXITSPOSTGEN' does not exist.")
                End If
            End If

        Catch ex As Exception
            ' Same once-only stack-trace rule as the other overload, with the same error code
            ' 2035.
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[2035]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[2035]" & ex.Message)
            End If
        Finally
            oT = Nothing
            sCode = Nothing
        End Try
    End Sub

#End Region

#Region " Gestion des referentiels "
    ''' <summary>
    ''' Reads all party groups of one payment from p_objXmlDoc into paired value and type
    ''' hashtables, then persists each group through m_SetReferential with the shared command and
    ''' p_lngIdTrsVir. The type "prelev" turns on the mandate, mandate history and presentation
    ''' groups. It turns off the ordering, debited account and suffix ordering groups.
    ''' </summary>
    Private Sub m_ManageReferential(ByVal p_strVirType As String _
                                        , ByRef p_objXmlDoc As XPathNavigator _
                                        , ByRef p_oCmd As Command _
                                        , ByRef p_oHashBankValue As Hashtable _
                                        , ByRef p_oHashBankType As Hashtable _
                                        , ByRef p_oHashAgencePayorValue As Hashtable _
                                        , ByRef p_oHashAgencePayorType As Hashtable _
                                        , ByRef p_oHashAgencePayeeValue As Hashtable _
                                        , ByRef p_oHashAgencePayeeType As Hashtable _
                                        , ByRef p_oHashOrderingValue As Hashtable _
                                        , ByRef p_oHashOrderingType As Hashtable _
                                        , ByRef p_oHashPayorValue As Hashtable _
                                        , ByRef p_oHashPayorType As Hashtable _
                                        , ByRef p_oHashBeneficiaryValue As Hashtable _
                                        , ByRef p_oHashBeneficiaryType As Hashtable _
                                        , ByRef p_oHashPayeeValue As Hashtable _
                                        , ByRef p_oHashPayeeType As Hashtable _
                                        , ByRef p_oHashCptePayorValue As Hashtable _
                                        , ByRef p_oHashCptePayorType As Hashtable _
                                        , ByRef p_oHashCptePayeeValue As Hashtable _
                                        , ByRef p_oHashCptePayeeType As Hashtable _
                                        , ByRef p_oHashSuffixPayorValue As Hashtable _
                                        , ByRef p_oHashSuffixPayorType As Hashtable _
                                        , ByRef p_oHashSuffixOrderingValue As Hashtable _
                                        , ByRef p_oHashSuffixOrderingType As Hashtable _
                                        , ByRef p_oHashMandatValue As Hashtable _
                                        , ByRef p_oHashMandatType As Hashtable _
                                        , ByRef p_oHashPresentationValue As Hashtable _
                                        , ByRef p_oHashPresentationType As Hashtable _
                                        , ByRef p_oHashMandatHstValue As Hashtable _
                                        , ByRef p_oHashMandatHstType As Hashtable _
                                        , ByVal p_lngIdTrsVir As Long)


        Dim oRs As Recordset = Nothing

        Try
            'BENEFICIARY AND PAYEE CHECK
            m_IsAskedBenefModeGest = 0

            ' Mandate history is read after the mandate because m_GetMandatHstValue receives the
            ' already filled mandate values.
            If p_strVirType = "prelev" Then
                '            Mandat
                Call m_GetMandatValue(p_oHashMandatValue, p_objXmlDoc, p_oHashMandatType)
                Call m_GetMandatHstValue(p_oHashMandatHstValue, p_objXmlDoc, p_oHashMandatHstType, p_oHashMandatValue)

            End If
            '            Bank
            Call m_GetBankValue(p_oHashBankValue, p_objXmlDoc, p_oHashBankType)
            '            AgencePayor
            Call m_GetAgencePayorValue(p_oHashAgencePayorValue, p_objXmlDoc, p_oHashAgencePayorType, p_strVirType)
            '            AgencePayee
            Call m_GetAgencePayeeValue(p_oHashAgencePayeeValue, p_objXmlDoc, p_oHashAgencePayeeType, p_strVirType)

            ' Presentation replaces ordering for direct debits, so p_oHashOrderingValue is only
            ' filled for other types, which is why every later ordering comparison sits behind a
            ' non-prelev test.
            If p_strVirType = "prelev" Then
                ' Presentation nodeP 09/03/2009
                Call m_GetPresentationValue(p_oHashPresentationValue, p_objXmlDoc, p_oHashPresentationType)
            Else
                '            Ordering
                Call m_GetOrderingValue(p_oHashOrderingValue, p_objXmlDoc, p_oHashOrderingType)
            End If

            '            Payor
            Call m_GetPayorValue(p_oHashPayorValue, p_objXmlDoc, p_oHashPayorType, p_strVirType)
            '            Beneficiary
            Call m_GetBeneficiaryValue(p_oHashBeneficiaryValue, p_objXmlDoc, p_oHashBeneficiaryType, p_strVirType)
            '            Payee
            Call m_GetPayeeValue(p_oHashPayeeValue, p_objXmlDoc, p_oHashPayeeType, p_strVirType)
            If p_strVirType <> "prelev" Then
                '            CptePayor
                Call m_GetCptePayorValue(p_oHashCptePayorValue, p_objXmlDoc, p_oHashCptePayorType)
            End If
            '            CptePayee
            Call m_GetCptePayeeValue(p_oHashCptePayeeValue, p_objXmlDoc, p_oHashCptePayeeType, p_strVirType)
            '            SuffixPayor
            Call m_GetSuffixPayorValue(p_oHashSuffixPayorValue, p_objXmlDoc, p_oHashSuffixPayorType, p_oHashAgencePayorValue, p_strVirType)

            ' Suffix ordering is read only when the payor name differs from the ordering name.
            ' Both VPNAME keys must exist, since a missing key yields Nothing and ToString then
            ' throws, surfacing as code 2021.
            If p_strVirType <> "prelev" Then
                '             SuffixOrdering
                If p_oHashPayorValue("VPNAME").ToString <> p_oHashOrderingValue("VPNAME").ToString Then
                    Call m_GetSuffixOrderingValue(p_oHashSuffixOrderingValue, p_objXmlDoc, p_oHashSuffixOrderingType, p_strVirType)
                End If
            End If

            ' For direct debits the mandate creditor must match the payee VPNAME, and the mandate
            ' debtor name and local RIB must match the payor's BENEF_NAME and BENEF_RIB; each
            ' mismatch goes through RaiseComException.
            If p_strVirType = "prelev" Then
                If p_oHashMandatValue("PAYEE").ToString <> p_oHashPayeeValue("VPNAME").ToString Then
                    RaiseComException("MandateCreditorName and CreditorName were different.")
                End If
                If p_oHashMandatValue("PAYEUR").ToString <> p_oHashPayorValue("BENEF_NAME").ToString Then
                    RaiseComException("MandateDebtorCode and DebtorCode were different.")
                End If
                If p_oHashMandatValue("PAYEUR_LOCAL_RIB").ToString <> p_oHashPayorValue("BENEF_RIB").ToString Then
                    RaiseComException("MandateLocalAcctId and DebtorAcctId were different.")
                End If
            End If
            ' From here each group is written only when its anchor node exists in the XML,
            ' whatever the read step put in its hashtables.
            If Not p_objXmlDoc.SelectSingleNode("//payment_list/payment/parties/issuingbank_infos") Is Nothing Then
                m_SetReferential(p_oHashBankValue, p_oHashBankType, "BANK", p_oCmd, p_strVirType, p_lngIdTrsVir)
            End If
            If Not p_objXmlDoc.SelectSingleNode("//payment_list/payment/parties/payor_bank") Is Nothing Then
                m_SetReferential(p_oHashAgencePayorValue, p_oHashAgencePayorType, "AGENCEPAYOR", p_oCmd, p_strVirType, p_lngIdTrsVir)
            End If
            If Not p_objXmlDoc.SelectSingleNode("//payment_list/payment/parties/payee/payee_bank") Is Nothing Then
                m_SetReferential(p_oHashAgencePayeeValue, p_oHashAgencePayeeType, "AGENCEPAYEE", p_oCmd, p_strVirType, p_lngIdTrsVir)
            End If

            ' Presentation and ordering follow the same split as the read step, so only the group
            ' that was filled gets written.
            If p_strVirType = "prelev" Then
                ' Presentation nodeP 09/03/2009
                If Not p_objXmlDoc.SelectSingleNode("//payment_list/payment/parties/presentation_infos") Is Nothing Then
                    m_SetReferential(p_oHashPresentationValue, p_oHashPresentationType, "PRESENTATION", p_oCmd, p_strVirType, p_lngIdTrsVir)
                End If
            Else
                If Not p_objXmlDoc.SelectSingleNode("//payment_list/payment/parties/orderingcustomer_infos") Is Nothing Then
                    m_SetReferential(p_oHashOrderingValue, p_oHashOrderingType, "ORDERING", p_oCmd, p_strVirType, p_lngIdTrsVir)
                End If
            End If
            If p_strVirType = "prelev" Then
                If Not p_objXmlDoc.SelectSingleNode("//payment_list/payment/transfer/mandate_infos") Is Nothing Then
                    m_SetReferential(p_oHashMandatValue, p_oHashMandatType, "MANDAT", p_oCmd, p_strVirType, p_lngIdTrsVir)
                End If
                If Not p_objXmlDoc.SelectSingleNode("//payment_list/payment/transfer/mandatehst_infos") Is Nothing Then
                    m_SetReferential(p_oHashMandatHstValue, p_oHashMandatHstType, "MANDATHST", p_oCmd, p_strVirType, p_lngIdTrsVir)
                End If
            End If

            ' The payor is written when either payor_infos or payor/identification exists; Or
            ' evaluates both lookups.
            If Not p_objXmlDoc.SelectSingleNode("//payment_list/payment/parties/payor_infos") Is Nothing Or
                    Not p_objXmlDoc.SelectSingleNode("//payment_list/payment/parties/payor/identification") Is Nothing Then
                m_SetReferential(p_oHashPayorValue, p_oHashPayorType, "PAYOR", p_oCmd, p_strVirType, p_lngIdTrsVir)
            End If
            '20150310 ticket CB-5281 - Ajout de la condition
            If p_strVirType = "vts" OrElse p_strVirType = "prelev" OrElse Not (p_strVirType = "vts") AndAlso p_oHashBeneficiaryValue("BENEF_NAME").ToString <> p_oHashPayeeValue("BENEF_NAME").ToString Then
                If Not p_objXmlDoc.SelectSingleNode("//payment_list/payment/parties/beneficiary_infos") Is Nothing Then
                    m_SetReferential(p_oHashBeneficiaryValue, p_oHashBeneficiaryType, "BENEFICIARY", p_oCmd, p_strVirType, p_lngIdTrsVir)
                End If
            End If
            If Not p_objXmlDoc.SelectSingleNode("//payment_list/payment/parties/payee/identification") Is Nothing Then
                m_SetReferential(p_oHashPayeeValue, p_oHashPayeeType, "PAYEE", p_oCmd, p_strVirType, p_lngIdTrsVir)
            End If
            If p_strVirType <> "prelev" Then
                If Not p_objXmlDoc.SelectSingleNode("//payment_list/payment/parties/debited_account_infos") Is Nothing Then
                    m_SetReferential(p_oHashCptePayorValue, p_oHashCptePayorType, "CPTEPAYOR", p_oCmd, p_strVirType, p_lngIdTrsVir)
                End If
            End If
            If Not p_objXmlDoc.SelectSingleNode("//payment_list/payment/parties/payee/payee_account") Is Nothing Then
                m_SetReferential(p_oHashCptePayeeValue, p_oHashCptePayeeType, "CPTEPAYEE", p_oCmd, p_strVirType, p_lngIdTrsVir)
            End If
            ' Suffix payor uses only the payor_infos anchor, so it is skipped when just
            ' payor/identification is present even though PAYOR is written.
            If Not p_objXmlDoc.SelectSingleNode("//payment_list/payment/parties/payor_infos") Is Nothing Then
                m_SetReferential(p_oHashSuffixPayorValue, p_oHashSuffixPayorType, "SUFFIXPAYOR", p_oCmd, p_strVirType, p_lngIdTrsVir)
            End If

            ' Uses the same name test as the read step, so SUFFIXORDERING is written only when its
            ' values were actually read.
            If p_strVirType <> "prelev" Then
                '            ORD_NAME est different de BENEFICIARY_NAME
                If p_oHashPayorValue("VPNAME").ToString <> p_oHashOrderingValue("VPNAME").ToString Then
                    If Not p_objXmlDoc.SelectSingleNode("//payment_list/payment/parties/orderingcustomer_infos") Is Nothing Then
                        m_SetReferential(p_oHashSuffixOrderingValue, p_oHashSuffixOrderingType, "SUFFIXORDERING", p_oCmd, p_strVirType, p_lngIdTrsVir)
                    End If
                End If
            End If

        Catch ex As Exception
            ' Code 2021 covers any failure in the reads, checks or writes, with the same once-only
            ' stack-trace rule as the exits methods.
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[2021]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[2021]" & ex.Message)
            End If
        Finally
            FreeDbContext(oRs, Nothing, Nothing, 0)
        End Try
    End Sub

#End Region

#End Region

End Class
