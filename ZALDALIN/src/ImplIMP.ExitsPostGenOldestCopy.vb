' Records post-generation exit settings and pushes a transfer's party data into the referential.
' The two m_SetExitsPostGen overloads open a transcoding store on Dsn_Fi and build a
' bank|parties|profile key. When the EXITSPOSTGEN table exists and that key has no correspondence
' yet, they create one whose value comes from PaySendFilePostGen; the REST overload first fills
' macro placeholders in that value. m_ManageReferential first fills every value/type hashtable
' pair from the XML navigator, then writes each pair through m_SetReferential, so the fill phase
' must finish before the write phase. All three methods report failures through RaiseComException
' and share the WriteStackTrace flag.
Option Strict Off
Option Explicit On

Imports System.Text
Imports System.Xml
Imports System.Xml.XPath
Imports ADODB
Imports System.Diagnostics
Imports TranscodageLib

Partial Public Class ImplIMP

    Inherits BASE

#Region "Private Method"

    ''' <summary>
    ''' Builds the key by joining bank, parties and profile with "|", so bank "B1", parties "P" and
    ''' profile "X" give "B1|P|X". An existing correspondence is left untouched, so calling again
    ''' with the same key never overwrites the stored value. When no correspondence exists, a null,
    ''' empty or whitespace-only PaySendFilePostGen is stored as an empty string.
    ''' </summary>
    Private Sub m_SetExitsPostGen(ByVal p_strBank As String, ByVal p_strParties As String, ByVal p_strProfile As String)
        '20090305 - begin
        Dim objTranscodage As ITranscodage = New CTranscodage
        Dim strLstAlgoCode As String = ""

        Try
            ' Open must come first, because TableExists and the correspondence calls below all
            ' work on the store opened from Dsn_Fi.
            objTranscodage.Open(Dsn_Fi)

            ' A missing EXITSPOSTGEN table is not an error: nothing is written, and the method
            ' only logs this in debug mode before returning normally.
            If (objTranscodage.TableExists("EXITSPOSTGEN") > 0) Then

                'See Postgen Trancodage for ERP documentation
                strLstAlgoCode = _
                    p_strBank & "|" & _
                    p_strParties & "|" & _
                    p_strProfile

                '20090717
                If (objTranscodage.CorrespondanceExists("EXITSPOSTGEN", strLstAlgoCode) > 0) Then

                    'Yet exist
                    If (Debug) Then
                        Console.WriteLine("Transcodage Table 'EXITSPOSTGEN' correspondance [{0}] already exist.", strLstAlgoCode)
                    End If
                Else

                    'Create it
                    objTranscodage.CorrespondanceCreate(User_Name, "EXITSPOSTGEN", strLstAlgoCode, If(String.IsNullOrWhiteSpace(PaySendFilePostGen), "", PaySendFilePostGen))
                End If

            ElseIf (Debug) Then
                Console.WriteLine("Transcodage Table 'EXITSPOSTGEN' does not exist.")
            End If
        Catch ex As Exception
            ' The stack trace is added only while WriteStackTrace is still False. Setting the flag
            ' before raising means later errors, from this or any other method using the flag,
            ' carry only the message.
            If Not WriteStackTrace Then
                WriteStackTrace = True
                ' The "[2035]" prefix marks the error as coming from the exits setup. The stack
                ' trace is wrapped between "<!--" and "-->" markers after the message.
                RaiseComException("[2035]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[2035]" & ex.Message)
            End If
        Finally
            objTranscodage = Nothing
            strLstAlgoCode = Nothing
        End Try
        '20090305 - end
    End Sub

    '20121115 Api REST
    Private Sub m_SetExitsPostGen(ByVal p_strBank As String, _
                                  ByVal p_strParties As String, _
                                  ByVal p_strProfile As String, _
                                  ByVal p_strService As String, _
                                  ByVal p_strProtocol As String, _
                                  ByVal p_strClient As String, _
                                  ByVal p_strCloudPartnerUrl As String)
        '20090305 - begin
        Dim objTranscodage As ITranscodage = New CTranscodage
        ' Uses the same lookup key as the three-argument overload. The extra service, protocol,
        ' client and URL arguments only feed macro substitution in the stored value, so they never
        ' change which correspondence is checked or created.
        Dim strLstAlgoCode As String = ""

        Try
            ' As in the other overload, the store must be opened before the table and
            ' correspondence checks.
            objTranscodage.Open(Dsn_Fi)

            If (objTranscodage.TableExists("EXITSPOSTGEN") > 0) Then

                'See Postgen Trancodage for ERP documentation
                strLstAlgoCode = _
                    p_strBank & "|" & _
                    p_strParties & "|" & _
                    p_strProfile

                '20090717
                If (objTranscodage.CorrespondanceExists("EXITSPOSTGEN", strLstAlgoCode) > 0) Then

                    'Yet exist
                    If (Debug) Then
                        Console.WriteLine("Transcodage Table 'EXITSPOSTGEN' correspondance [{0}] already exist.", strLstAlgoCode)
                    End If
                Else

                    '07/12/2012 - Hydratation des Macros
                    'Create it
                    Dim value As String
                    ' Reads the shared PaySendFilePostGen template into a local, so substitution
                    ' never changes the template for later calls.
                    value = PaySendFilePostGen
                    ' Null, empty or whitespace-only templates are stored as an empty string and
                    ' skip substitution, since calling Replace on Nothing would throw and be
                    ' raised as [2035].
                    If (String.IsNullOrWhiteSpace(value)) Then
                        value = ""
                    Else
                        ' Each Replace runs on the previous result, in this fixed order. A
                        ' template "@baseurl_of_srp_service@/@service_name@" with URL "U" and
                        ' service "S" becomes "U/S". If an argument inserted earlier itself
                        ' contains a later placeholder, that text is replaced too.
                        value = value.Replace("@protocol_name@", p_strProtocol)
                        value = value.Replace("@client_name@", p_strClient)
                        ' The partner placeholder takes the bank argument, the same value that
                        ' forms the first segment of the lookup key.
                        value = value.Replace("@partner_name@", p_strBank)
                        value = value.Replace("@service_name@", p_strService)
                        value = value.Replace("@baseurl_of_srp_service@", p_strCloudPartnerUrl)
                    End If

                    ' The substituted value is stored under the plain bank|parties|profile key.
                    objTranscodage.CorrespondanceCreate(User_Name, "EXITSPOSTGEN", strLstAlgoCode, value)
                End If

            ElseIf (Debug) Then
                Console.WriteLine("Transcodage Table 'EXITSPOSTGEN' does not exist.")
            End If
        Catch ex As Exception
            ' Same one-time stack trace rule and "[2035]" prefix as the other overload.
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[2035]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[2035]" & ex.Message)
            End If
        Finally
            objTranscodage = Nothing
            strLstAlgoCode = Nothing
        End Try
        '20090305 - end
    End Sub

    ''' <summary>
    ''' Gestion du référentiel des sous projet via le fichier XML des données intégres
    ''' </summary>
    ''' <param name="p_strVirType"></param>
    ''' <param name="p_objXmlDoc"></param>
    ''' <param name="p_oCmd"></param>
    ''' <param name="p_oHashBankValue"></param>
    ''' <param name="p_oHashBankType"></param>
    ''' <param name="p_oHashAgencePayorValue"></param>
    ''' <param name="p_oHashAgencePayorType"></param>
    ''' <param name="p_oHashAgencePayeeValue"></param>
    ''' <param name="p_oHashAgencePayeeType"></param>
    ''' <param name="p_oHashOrderingValue"></param>
    ''' <param name="p_oHashOrderingType"></param>
    ''' <param name="p_oHashPayorValue"></param>
    ''' <param name="p_oHashPayorType"></param>
    ''' <param name="p_oHashBeneficiaryValue"></param>
    ''' <param name="p_oHashBeneficiaryType"></param>
    ''' <param name="p_oHashPayeeValue"></param>
    ''' <param name="p_oHashPayeeType"></param>
    ''' <param name="p_oHashCptePayorValue"></param>
    ''' <param name="p_oHashCptePayorType"></param>
    ''' <param name="p_oHashCptePayeeValue"></param>
    ''' <param name="p_oHashCptePayeeType"></param>
    ''' <param name="p_oHashSuffixPayorValue"></param>
    ''' <param name="p_oHashSuffixPayorType"></param>
    ''' <param name="p_oHashSuffixOrderingValue"></param>
    ''' <param name="p_oHashSuffixOrderingType"></param>
    Private Sub m_ManageReferential(ByVal p_strVirType As String, _
                                    ByRef p_objXmlDoc As XPathNavigator, _
                                    ByRef p_oCmd As Command, _
                                    ByRef p_oHashBankValue As Hashtable, _
                                    ByRef p_oHashBankType As Hashtable, _
                                    ByRef p_oHashAgencePayorValue As Hashtable, _
                                    ByRef p_oHashAgencePayorType As Hashtable, _
                                    ByRef p_oHashAgencePayeeValue As Hashtable, _
                                    ByRef p_oHashAgencePayeeType As Hashtable, _
                                    ByRef p_oHashOrderingValue As Hashtable, _
                                    ByRef p_oHashOrderingType As Hashtable, _
                                    ByRef p_oHashPayorValue As Hashtable, _
                                    ByRef p_oHashPayorType As Hashtable, _
                                    ByRef p_oHashBeneficiaryValue As Hashtable, _
                                    ByRef p_oHashBeneficiaryType As Hashtable, _
                                    ByRef p_oHashPayeeValue As Hashtable, _
                                    ByRef p_oHashPayeeType As Hashtable, _
                                    ByRef p_oHashCptePayorValue As Hashtable, _
                                    ByRef p_oHashCptePayorType As Hashtable, _
                                    ByRef p_oHashCptePayeeValue As Hashtable, _
                                    ByRef p_oHashCptePayeeType As Hashtable, _
                                    ByRef p_oHashSuffixPayorValue As Hashtable, _
                                    ByRef p_oHashSuffixPayorType As Hashtable, _
                                    ByRef p_oHashSuffixOrderingValue As Hashtable, _
                                    ByRef p_oHashSuffixOrderingType As Hashtable)

        Dim strErrorMsg As New StringBuilder("", 4096)
        Dim m_rs As Recordset = Nothing '20091117 - FA0909-400
        Dim objCmd As Command = Nothing
        Dim objConn As Connection = Nothing

        ' The Try first resets m_IsAskedBenefModeGest to 0 before any getter runs. Each
        ' m_Get...Value call then fills its ByRef value and type tables from p_objXmlDoc, and the
        ' write phase reads entries such as VPNAME and BENEF_NAME from those filled tables.
        Try
            'Formatage du referentiel via methode GetInfo

#Region "Valorisation de l'agence bank (PayorCompanyInfos)"
            'Valorisation de l'agence bank (PayorCompanyInfos)
            'Initialisation des variables
            m_IsAskedBenefModeGest = 0 '20100510 - FA1004-124

            'Execute la methode GetInfo (Valorisation bank)
            Call m_GetBankValue(p_oHashBankValue, p_objXmlDoc, p_oHashBankType)
            'Execute la methode GetInfo (Valorisation agence payor)
            Call m_GetAgencePayorValue(p_oHashAgencePayorValue, p_objXmlDoc, p_oHashAgencePayorType)
            'Execute la methode GetInfo (Valorisation agence payee)
            Call m_GetAgencePayeeValue(p_oHashAgencePayeeValue, p_objXmlDoc, p_oHashAgencePayeeType, p_strVirType)
#End Region

#Region "Valorisation des contreparties (Ordering, Payor, Beneficiary et payee)"

            'Execute la methode GetInfo (Valorisation ordering)
            Call m_GetOrderingValue(p_oHashOrderingValue, p_objXmlDoc, p_oHashOrderingType)
            'Execute la methode GetInfo (Valorisation payor)
            Call m_GetPayorValue(p_oHashPayorValue, p_objXmlDoc, p_oHashPayorType)
            'Execute la methode GetInfo (Valorisation beneficiary)
            Call m_GetBeneficiaryValue(p_oHashBeneficiaryValue, p_objXmlDoc, p_oHashBeneficiaryType, p_strVirType)
            'Execute la methode GetInfo (Valorisation payee)
            Call m_GetPayeeValue(p_oHashPayeeValue, p_objXmlDoc, p_oHashPayeeType, p_strVirType)

#End Region

#Region "Valorisation du compte de la contrepartie (cptePayor, cptePayee) & du suffix"

            'Execute la methode GetInfo (Valorisation compte payor)
            Call m_GetCptePayorValue(p_oHashCptePayorValue, p_objXmlDoc, p_oHashCptePayorType)
            'Execute la methode GetInfo (Valorisation compte payee)
            Call m_GetCptePayeeValue(p_oHashCptePayeeValue, p_objXmlDoc, p_oHashCptePayeeType, p_strVirType)

            'Execute la methode GetInfo (Valorisation suffix payor)
            Call m_GetSuffixPayorValue(p_oHashSuffixPayorValue, p_objXmlDoc, p_oHashSuffixPayorType, p_oHashAgencePayorValue, p_strVirType)

            ' The ordering suffix is filled only when the payor and ordering VPNAME differ, using
            ' a case-sensitive String.Compare. When they are equal, p_oHashSuffixOrderingValue
            ' stays as the caller passed it. If either table lacks VPNAME, ToString on Nothing
            ' throws, and the error is raised as [2021].
            If String.Compare(p_oHashPayorValue("VPNAME").ToString(), p_oHashOrderingValue("VPNAME").ToString()) <> 0 Then
                'Execute la methode GetInfo (Valorisation suffix ordering)
                Call m_GetSuffixOrderingValue(p_oHashSuffixOrderingValue, p_objXmlDoc, p_oHashSuffixOrderingType, p_strVirType)
            End If
#End Region

#Region "Gestion du Referentiel"

            ' Writes run in a fixed order through the caller's p_oCmd: bank, agencies,
            ' counterparties, accounts, then suffixes. Each call passes one value/type pair
            ' together with its category label.
            Call m_SetReferential(p_oHashBankValue, p_oHashBankType, "BANK", p_oCmd, p_strVirType)

            Call m_SetReferential(p_oHashAgencePayorValue, p_oHashAgencePayorType, "AGENCEPAYOR", p_oCmd, p_strVirType)

            Call m_SetReferential(p_oHashAgencePayeeValue, p_oHashAgencePayeeType, "AGENCEPAYEE", p_oCmd, p_strVirType)

            Call m_SetReferential(p_oHashOrderingValue, p_oHashOrderingType, "ORDERING", p_oCmd, p_strVirType)

            Call m_SetReferential(p_oHashPayorValue, p_oHashPayorType, "PAYOR", p_oCmd, p_strVirType)

            '02/12/2011 - Payor = Beneficiary
            If String.Compare(p_strVirType, "vts") = 0 OrElse (String.Compare(p_strVirType, "vts") <> 0 AndAlso String.Compare(p_oHashBeneficiaryValue("BENEF_NAME").ToString(), p_oHashPayeeValue("BENEF_NAME").ToString()) <> 0) Then
                ' The condition reduces to: type is "vts" or the names differ. So every "vts"
                ' transfer writes the beneficiary, while another type, say "vti", with BENEF_NAME
                ' "ACME" in both beneficiary and payee skips it. The type match is case-sensitive,
                ' so "VTS" does not count as "vts".
                Call m_SetReferential(p_oHashBeneficiaryValue, p_oHashBeneficiaryType, "BENEFICIARY", p_oCmd, p_strVirType)
            End If

            ' The payee is always written, whatever the outcome of the beneficiary test above.
            Call m_SetReferential(p_oHashPayeeValue, p_oHashPayeeType, "PAYEE", p_oCmd, p_strVirType)

            Call m_SetReferential(p_oHashCptePayorValue, p_oHashCptePayorType, "CPTEPAYOR", p_oCmd, p_strVirType)

            '20070420 - mutliacces referentiel de compte
            Call m_SetReferential(p_oHashCptePayeeValue, p_oHashCptePayeeType, "CPTEPAYEE", p_oCmd, p_strVirType)

            ' The payor suffix was always filled above, so it is always written.
            Call m_SetReferential(p_oHashSuffixPayorValue, p_oHashSuffixPayorType, "SUFFIXPAYOR", p_oCmd, p_strVirType)


            ' Uses the same VPNAME test as the fill phase, so the ordering suffix pair is written
            ' only in calls that filled it.
            If String.Compare(p_oHashPayorValue("VPNAME").ToString(), p_oHashOrderingValue("VPNAME").ToString()) <> 0 Then
                Call m_SetReferential(p_oHashSuffixOrderingValue, p_oHashSuffixOrderingType, "SUFFIXORDERING", p_oCmd, p_strVirType)
            End If

#End Region

        Catch ex As Exception
            ' Any failure in the fill or write phases stops the remaining writes, so earlier
            ' categories may already be stored. It is raised with "[2021]" and the shared one-time
            ' stack trace rule.
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[2021]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[2021]" & ex.Message)
            End If
        Finally
            ' The cleanup call runs on both success and failure. It receives the method's own
            ' recordset, command and connection locals, not the caller's p_oCmd.
            FreeDbContext(m_rs, objCmd, objConn, 0)
        End Try

    End Sub

#End Region

End Class
