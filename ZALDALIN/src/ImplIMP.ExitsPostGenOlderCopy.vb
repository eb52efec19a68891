' Stores a post-generation exit value per bank, parties and profile in the EXITSPOSTGEN
' transcodage table, and builds then saves the referential hashtables of a transfer or
' direct-debit order read from XML. Both m_SetExitsPostGen overloads follow the same steps: open
' the transcodage store on Dsn_Fi, check that the table exists, build the key
' "bank|parties|profile", and create the entry only if that key is absent. m_ManageReferential
' fills each value/type hashtable pair from the XPathNavigator through the m_Get helpers, runs the
' mandate consistency checks for "prelev", then writes the pairs through m_SetReferential with the
' shared Command in a fixed order. Errors are re-raised through RaiseComException with codes
' [2035] or [2021], and the shared WriteStackTrace flag lets a stack trace be appended only while
' it is still False.
Imports System.Text
Imports System.Collections
Imports ADODB
Imports DTSCOMMONPAY
Imports Microsoft.VisualBasic
Imports System.Runtime.InteropServices
Imports System.Xml.XPath
Imports TranscodageLib
Imports SevenZip


Partial Public Class ImplIMP
    Inherits ZALDALIN.BASE

    ''' <summary>
    ''' This overload stores PaySendFilePostGen as it is, without replacing any placeholders.
    ''' </summary>
    Private Sub m_SetExitsPostGen(ByVal p_strBank As String, ByVal p_strParties As String, ByVal p_strProfile As String)
        Dim l_oTranscodage As TranscodageLib.CTranscodage = New TranscodageLib.CTranscodage()
        Dim l_strIdentifier As String = ""

        Try
            l_oTranscodage.Open(Dsn_Fi)

            ' When the table is missing, nothing is written and only a debug message is printed,
            ' so the caller gets no error.
            If l_oTranscodage.TableExists("EXITSPOSTGEN") > 0 Then
                ' For example, bank "B1", parties "P2" and profile "STD" give the key "B1|P2|STD".
                l_strIdentifier = p_strBank & "|" & p_strParties & "|" & p_strProfile

                ' An existing entry is never overwritten, so changing PaySendFilePostGen later has
                ' no effect on keys that were already created.
                If l_oTranscodage.CorrespondanceExists("EXITSPOSTGEN", l_strIdentifier) > 0 Then
                    If Debug Then Console.WriteLine("Transcodage Table 'EXITSPOSTGEN' correspondance [{0}] already exist.", l_strIdentifier)
                Else
                    ' A Nothing, empty or whitespace-only PaySendFilePostGen is stored as an empty
                    ' string, so an entry is still created for the key.
                    l_oTranscodage.CorrespondanceCreate(User_Name, "EXITSPOSTGEN", l_strIdentifier, If(String.IsNullOrWhiteSpace(PaySendFilePostGen), "", PaySendFilePostGen))
                End If
            Else
                If Debug Then Console.WriteLine("Transcodage Table 'EXITSPOSTGEN' does not exist.")
            End If

        Catch ex As Exception
            ' WriteStackTrace is shared state. The first failure that finds it False sets it and
            ' carries the stack trace inside "<!-- -->" markers, and any failure after that sends
            ' only the message.
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[2035]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[2035]" & ex.Message)
            End If
        Finally
            ' The references are cleared in Finally, so this runs on both the success path and the
            ' error path.
            l_oTranscodage = Nothing
            l_strIdentifier = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' This does the same as the three-argument overload, but fills placeholders in the stored
    ''' value. The key is still built only from bank, parties and profile, so service, protocol,
    ''' client and URL do not make entries distinct.
    ''' </summary>
    Private Sub m_SetExitsPostGen(ByVal p_strBank As String, ByVal p_strParties As String, ByVal p_strProfile As String, _
                                  ByVal p_strService As String, ByVal p_strProtocol As String, ByVal p_strClient As String, ByVal p_strCloudPartnerUrl As String)
        Dim l_oTranscodage As TranscodageLib.CTranscodage = New TranscodageLib.CTranscodage()
        Dim l_strIdentifier As String = ""

        Try
            l_oTranscodage.Open(Dsn_Fi)

            If l_oTranscodage.TableExists("EXITSPOSTGEN") > 0 Then
                l_strIdentifier = p_strBank & "|" & p_strParties & "|" & p_strProfile

                If l_oTranscodage.CorrespondanceExists("EXITSPOSTGEN", l_strIdentifier) > 0 Then
                    If Debug Then Console.WriteLine("Transcodage Table 'EXITSPOSTGEN' correspondance [{0}] already exist.", l_strIdentifier)
                Else
                    ' A blank template is stored as an empty string. Otherwise each placeholder is
                    ' replaced wherever it appears, using a case-sensitive match.
                    Dim l_strValue As String = PaySendFilePostGen
                    If String.IsNullOrWhiteSpace(l_strValue) Then
                        l_strValue = ""
                    Else
                        l_strValue = l_strValue.Replace("@protocol_name@", p_strProtocol)
                        l_strValue = l_strValue.Replace("@client_name@", p_strClient)
                        l_strValue = l_strValue.Replace("@partner_name@", p_strBank)
                        l_strValue = l_strValue.Replace("@service_name@", p_strService)
                        l_strValue = l_strValue.Replace("@baseurl_of_srp_service@", p_strCloudPartnerUrl)
                    End If
                    l_oTranscodage.CorrespondanceCreate(User_Name, "EXITSPOSTGEN", l_strIdentifier, l_strValue)
                End If
            Else
                If Debug Then Console.WriteLine("Transcodage Table 'EXITSPOSTGEN' does not exist.")
            End If

        Catch ex As Exception
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[2035]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[2035]" & ex.Message)
            End If
        Finally
            l_oTranscodage = Nothing
            l_strIdentifier = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' The caller supplies the hashtables ByRef and they are filled in place. The caller can read
    ''' them again after the call, and for "prelev" and non-"prelev" orders a different subset of
    ''' them is filled.
    ''' </summary>
    Private Sub m_ManageReferential(ByVal p_strVirType As String, ByRef p_objXmlDoc As XPathNavigator, ByRef p_oCmd As Command _
                                    , ByRef p_oHashBankValue As Hashtable, ByRef p_oHashBankType As Hashtable _
                                    , ByRef p_oHashAgencePayorValue As Hashtable, ByRef p_oHashAgencePayorType As Hashtable _
                                    , ByRef p_oHashAgencePayeeValue As Hashtable, ByRef p_oHashAgencePayeeType As Hashtable _
                                    , ByRef p_oHashOrderingValue As Hashtable, ByRef p_oHashOrderingType As Hashtable _
                                    , ByRef p_oHashPayorValue As Hashtable, ByRef p_oHashPayorType As Hashtable _
                                    , ByRef p_oHashBeneficiaryValue As Hashtable, ByRef p_oHashBeneficiaryType As Hashtable _
                                    , ByRef p_oHashPayeeValue As Hashtable, ByRef p_oHashPayeeType As Hashtable _
                                    , ByRef p_oHashCptePayorValue As Hashtable, ByRef p_oHashCptePayorType As Hashtable _
                                    , ByRef p_oHashCptePayeeValue As Hashtable, ByRef p_oHashCptePayeeType As Hashtable _
                                    , ByRef p_oHashSuffixPayorValue As Hashtable, ByRef p_oHashSuffixPayorType As Hashtable _
                                    , ByRef p_oHashSuffixOrderingValue As Hashtable, ByRef p_oHashSuffixOrderingType As Hashtable _
                                    , ByRef p_oHashMandatValue As Hashtable, ByRef p_oHashMandatType As Hashtable _
                                    , ByRef p_oHashPresentationValue As Hashtable, ByRef p_oHashPresentationType As Hashtable _
                                    , ByRef p_oHashMandatHstValue As Hashtable, ByRef p_oHashMandatHstType As Hashtable _
                                    )
        Dim l_strValue As New StringBuilder("", 4096)
        Dim l_oRs As Recordset = Nothing

        Try
            ' The value is reset to 0 at the start of each call, so nothing from a previous order
            ' carries over.
            m_IsAskedBenefModeGest = 0

            'Creation des referentiels ordre de virement
            '***********************************************************
            'Creation du referentiel mandat prelevement
            If String.Compare(p_strVirType, "prelev") = 0 Then
                ' The mandate table is filled first because m_GetMandatHstValue receives
                ' p_oHashMandatValue, so these two calls must stay in this order.
                m_GetMandatValue(p_oHashMandatValue, p_objXmlDoc, p_oHashMandatType)
                m_GetMandatHstValue(p_oHashMandatHstValue, p_objXmlDoc, p_oHashMandatHstType, p_oHashMandatValue)
            End If
            'creation du referentiel banque
            m_GetBankValue(p_oHashBankValue, p_objXmlDoc, p_oHashBankType)

            'creation du referentiel agenceorientationdom(tag "AGNT")
            m_GetAgencePayorValue(p_oHashAgencePayorValue, p_objXmlDoc, p_oHashAgencePayorType, p_strVirType)

            'creation du referentiel agenceconversion(tag "CDTRAGT")
            m_GetAgencePayeeValue(p_oHashAgencePayeeValue, p_objXmlDoc, p_oHashAgencePayeeType, p_strVirType)
            ' A direct debit builds the presentation referential in place of the ordering one. The
            ' later write step chooses between the two in the same way.
            If String.Compare(p_strVirType, "prelev") = 0 Then
                'creation du referentiel earlypresentment(tag "LCLINSTRM"/"CD"=="ESY")
                m_GetPresentationValue(p_oHashPresentationValue, p_objXmlDoc, p_oHashPresentationType)
            Else
                'creation du referentiel orderclient(tagS "DBTR" et "CDTR")
                m_GetOrderingValue(p_oHashOrderingValue, p_objXmlDoc, p_oHashOrderingType)
            End If

            'creation du referentiel donneurdordre(tag "DBTR")
            m_GetPayorValue(p_oHashPayorValue, p_objXmlDoc, p_oHashPayorType, p_strVirType)

            'creation du referentiel beneficiaire(tag "CDTRACCT")
            m_GetBeneficiaryValue(p_oHashBeneficiaryValue, p_objXmlDoc, p_oHashBeneficiaryType, p_strVirType)

            'creation du referentiel conversionviaimf(tag "CDTR")
            m_GetPayeeValue(p_oHashPayeeValue, p_objXmlDoc, p_oHashPayeeType, p_strVirType)


            ' The payor account referential is built only for non-"prelev" orders.
            If String.Compare(p_strVirType, "prelev") <> 0 Then
                'creation du referentiel cpteorientationdom(tag "DBTRACCT")
                m_GetCptePayorValue(p_oHashCptePayorValue, p_objXmlDoc, p_oHashCptePayorType)
            End If

            'creation du referentiel cpteconversion(tag "CDTRACCT")
            m_GetCptePayeeValue(p_oHashCptePayeeValue, p_objXmlDoc, p_oHashCptePayeeType, p_strVirType)

            'creation du referentiel extoriginatorname(tag "DBTR")
            m_GetSuffixPayorValue(p_oHashSuffixPayorValue, p_objXmlDoc, p_oHashSuffixPayorType, p_oHashAgencePayorValue, p_strVirType)

            'creation du referentiel extordererident(tag "DBTR" et "CDTR")
            If (String.Compare(p_strVirType, "prelev") <> 0) Then
                ' The suffix ordering referential is built only when the payor and ordering VPNAME
                ' values differ. If either table lacks the "VPNAME" key, Item returns Nothing,
                ' ToString fails, and the error is reported under [2021].
                If (String.Compare(p_oHashPayorValue.Item("VPNAME").ToString, p_oHashOrderingValue.Item("VPNAME").ToString) <> 0) Then
                    m_GetSuffixOrderingValue(p_oHashSuffixOrderingValue, p_objXmlDoc, p_oHashSuffixOrderingType, p_strVirType)
                End If
            End If

            'Controle des coherences
            '*****************************
            If (String.Compare(p_strVirType, "prelev") = 0) Then
                'vérifier la cohérence entre les champs de cr et mandat
                If (String.Compare(p_oHashMandatValue.Item("PAYE").ToString, p_oHashPayeeValue.Item("VPNAME").ToString) <> 0) Then RaiseComException("MandateCreditorName and CreditorName were different.")
                ' The mandate fields are checked against the creditor and debtor data with a
                ' culture-sensitive, case-sensitive String.Compare, so any difference in case
                ' counts as a mismatch.
                If (String.Compare(p_oHashMandatValue.Item("PAYEUR").ToString, p_oHashPayorValue.Item("BENEF_NAME").ToString) <> 0) Then RaiseComException("MandateDebtorCode and DebtorCode were different.")
                If (String.Compare(p_oHashMandatValue.Item("PAYEUR_LOCAL_RIB").ToString, p_oHashPayorValue.Item("BENEF_RIB").ToString) <> 0) Then RaiseComException("MandateLocalAcctId and DebtorAcctId were different.")
            End If


            'Insertion dans les tables temporaire
            m_SetReferential(p_oHashBankValue, p_oHashBankType, "BANK", p_oCmd, p_strVirType)
            ' From here on, tables are written in the same order they were built. Each call
            ' depends on the type table matching its value table.
            m_SetReferential(p_oHashAgencePayorValue, p_oHashAgencePayorType, "AGENCEPAYOR", p_oCmd, p_strVirType)
            m_SetReferential(p_oHashAgencePayeeValue, p_oHashAgencePayeeType, "AGENCEPAYEE", p_oCmd, p_strVirType)
            ' Presentation is written for "prelev" and ordering otherwise, which mirrors the build
            ' step above.
            If String.Compare(p_strVirType, "prelev") = 0 Then
                m_SetReferential(p_oHashPresentationValue, p_oHashPresentationType, "PRESENTATION", p_oCmd, p_strVirType)
            Else
                m_SetReferential(p_oHashOrderingValue, p_oHashOrderingType, "ORDERING", p_oCmd, p_strVirType)
            End If
            If String.Compare(p_strVirType, "prelev") = 0 Then
                ' Mandate and mandate history are written only for "prelev", the only type for
                ' which they were built here.
                m_SetReferential(p_oHashMandatValue, p_oHashMandatType, "MANDAT", p_oCmd, p_strVirType)
                m_SetReferential(p_oHashMandatHstValue, p_oHashMandatHstType, "MANDATHST", p_oCmd, p_strVirType)
            End If
            m_SetReferential(p_oHashPayorValue, p_oHashPayorType, "PAYOR", p_oCmd, p_strVirType)

            ' For "vts" and "prelev" the beneficiary is always written. For any other type it is
            ' written only when its BENEF_NAME differs from the payee's. For example, "ACME" on
            ' both sides skips the write.
            If (String.Compare(p_strVirType, "vts") = 0 _
                OrElse String.Compare(p_strVirType, "prelev") = 0 _
                OrElse (String.Compare(p_strVirType, "vts") <> 0 AndAlso String.Compare(p_oHashBeneficiaryValue.Item("BENEF_NAME").ToString, p_oHashPayeeValue.Item("BENEF_NAME").ToString) <> 0)) _
                Then
                m_SetReferential(p_oHashBeneficiaryValue, p_oHashBeneficiaryType, "BENEFICIARY", p_oCmd, p_strVirType)
            End If

            m_SetReferential(p_oHashPayeeValue, p_oHashPayeeType, "PAYEE", p_oCmd, p_strVirType)
            ' CPTEPAYOR is written for every type, including "prelev", where this method did not
            ' fill it and the table holds whatever the caller passed in.
            m_SetReferential(p_oHashCptePayorValue, p_oHashCptePayorType, "CPTEPAYOR", p_oCmd, p_strVirType)
            m_SetReferential(p_oHashCptePayeeValue, p_oHashCptePayeeType, "CPTEPAYEE", p_oCmd, p_strVirType)
            m_SetReferential(p_oHashSuffixPayorValue, p_oHashSuffixPayorType, "SUFFIXPAYOR", p_oCmd, p_strVirType)
            If (String.Compare(p_strVirType, "prelev") <> 0) Then
                ' This uses the same VPNAME test as the build step, so SUFFIXORDERING is written
                ' only when it was built.
                If (String.Compare(p_oHashPayorValue.Item("VPNAME").ToString, p_oHashOrderingValue.Item("VPNAME").ToString) <> 0) Then
                    m_SetReferential(p_oHashSuffixOrderingValue, p_oHashSuffixOrderingType, "SUFFIXORDERING", p_oCmd, p_strVirType)
                End If
            End If

        Catch exc As Exception
            ' A failure in any build, check or write step is reported under [2021] and follows the
            ' same WriteStackTrace rule as the [2035] handler.
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[2021]" & exc.Message & "<!--" & exc.StackTrace & "-->")
            Else
                RaiseComException("[2021]" & exc.Message)
            End If
        Finally
            ' The database context is released in Finally, so it is freed whether or not an error
            ' occurred.
            FreeDbContext(l_oRs, Nothing, Nothing, 0)
        End Try
    End Sub

End Class
