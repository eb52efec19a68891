' Checks one imported transfer row, held as column-to-value and column-to-type hashtables, against
' the database. If the row passes, the code inserts it into ORDERPAYDATA, logs its status and
' passes any invoices on to a further control. m_CtrlII_op runs its checks in a fixed order, and a
' failure stops the row at once, so later checks never run for a rejected row. Most failures write
' a rejection through m_GenXmlRptRejet and set p_blnSuccess to False. Numeric row values reach SQL
' through m_NumericSqlLiteral, which yields the trimmed number or NULL. The shared m_objDateTime
' gives each inserted row a distinct creation timestamp, and that timestamp is later used to find
' the row again. Unexpected exceptions become a COM exception tagged [3011]. m_IsAeEcoMotif tells
' whether a payee country, given directly or taken from a BIC, is AE.
Imports System.IO
Imports System.Text
Imports System.Globalization
Imports ADODB

Partial Public Class ImplIMP
    Inherits BASE

#Region "PRIVATE Methods"


    ' cette fonction permet de controler et générer les opirations de bilanterale immediate 
    Private Sub m_CtrlII_op(ByRef p_hashType As Hashtable, ByRef p_hashVal As Hashtable, ByRef p_oCmd As Command, ByRef p_blnSuccess As Boolean, ByRef p_hwdRjFile As StreamWriter, ByRef p_hwdRptFile As StreamWriter, ByVal p_i As Integer, ByVal p_lngIdBatch As Long)

        ' sbSql is reused for every query. Each successful Execute is followed by Remove(0,
        ' Length), so the next Append starts from an empty buffer.
        Dim sbSql As New StringBuilder("", 4096)
        ' sbColumns and sbValues are filled in the same loop pass, so the Nth column name always
        ' lines up with the Nth value in the final INSERT.
        Dim sbColumns As New StringBuilder("", 4096)
        Dim sbValues As New StringBuilder("", 4096)
        Dim strTemp As String = ""
        Dim strBenefRib As String = Nothing
        Dim strBenefNonRes As String = Nothing
        Dim strBenefInfo As String = Nothing
        Dim rs As Recordset = Nothing
        Dim intMajAutBenef As Integer, intMaxLength As Integer
        Dim intConvRibTiers As Integer, intDeductCodeBic As Integer
        ' This flag is passed to m_CtrlIIBenefFromVirImp and read afterwards. A True value after
        ' that call ends the row without a further rejection being written here.
        Dim m_blnIsAeMotif As Boolean = False
        Dim ienum As IDictionaryEnumerator = Nothing
        ' This object is used only to get ImplCPEntityName for the category filter, and it is
        ' released right after.
        Dim objImplORDERPAY As New ImplORDERPAY

        Try

            ' VIR_TYPE must be present and equal "7" as text. An empty value and a different value
            ' give different rejection codes. For example, "07" or " 7" is rejected because the
            ' comparison does no trimming or numeric conversion.
            strTemp = p_hashVal("VIR_TYPE").ToString()
            If String.IsNullOrEmpty(strTemp) Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_TYPE_DE_TRANSA", "", p_hwdRjFile, "op")
                p_blnSuccess = False
                Exit Sub
            End If

            If String.Compare(strTemp, "7") <> 0 Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_TYPE_DE_TRANSAC", "", p_hwdRjFile, "op")
                p_blnSuccess = False
                Exit Sub
            End If

            ' Contrôler le donneur d'ordre
            If CP_Type <> 1 Then
                ' When CP_Type is not 1, DONORDRE is looked up in ENTITE and its NAME_CP must
                ' equal PAYEUR. Single quotes are doubled, so O'X is sent as 'O''X'.
                sbSql.Append("SELECT NAME_CP FROM ENTITE where VPNAME = '") : sbSql.Append(p_hashVal("DONORDRE").ToString().Replace("'", "''").Trim()) : sbSql.Append("'")

                Try

                    p_oCmd.CommandText = sbSql.ToString()
                    rs = p_oCmd.Execute(Type.Missing, Type.Missing, -1)
                    sbSql.Remove(0, sbSql.Length)

                Catch oExcept As Exception

                    rs = Nothing
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_ERREUR_DE_R", oExcept.Message, p_hwdRjFile, "op")
                    p_blnSuccess = False
                    Exit Sub

                End Try

                ' la banque company n'existe pas
                If rs.EOF = True OrElse rs.Fields("NAME_CP").Value Is DBNull.Value Then
                    rs.Close()
                    rs = Nothing
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_PAYEUR_NOT_DONORDRE", "", p_hwdRjFile, "op")
                    p_blnSuccess = False
                    Exit Sub
                End If
                ' le donneur d'order doit être la banque company
                If String.Compare(rs.Fields("NAME_CP").Value.ToString().Trim, p_hashVal("PAYEUR").ToString()) <> 0 Then
                    rs.Close()
                    rs = Nothing
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_PAYEUR_NOT_DONORDRE", "", p_hwdRjFile, "op")
                    p_blnSuccess = False
                    Exit Sub
                End If
                rs.Close()
                rs = Nothing

            End If

            ' Recuperer les information de la categories de remise
            If String.IsNullOrEmpty(p_hashVal("IDCAT").ToString) Then
                ' A DBNull IDCAT becomes "". m_NumericSqlLiteral then turns it into NULL, and
                ' under standard SQL comparison IDCAT=NULL matches no row. The row therefore ends
                ' in IDS_CATEGORIE_DE_TRA.
                p_hashVal("IDCAT") = ""
            End If

            ' One query reads both the import options and the payee for the category. Both joins
            ' are LEFT OUTER, so a missing option row or payee gives DBNull columns rather than
            ' dropping the category row. Only a missing category yields EOF.
            sbSql.Append("SELECT OPT_IMPORT2.MAJAUTBENEF,BENEF.BENEF_NON_RESIDENT,BENEF.BENEF_RIB,OPT_IMPORT2.CONVRIBTIERS,OPT_IMPORT2.DEDUCTCODEBIC,BENEF.VALIDTIERS FROM CAT_TRANS_PAY ")
            sbSql.Append(" LEFT OUTER JOIN OPT_IMPORT2 ON (OPT_IMPORT2.VPNAME = '") : sbSql.Append(Entity_Name) : sbSql.Append("' AND OPT_IMPORT2.IDCAT=CAT_TRANS_PAY.IDCAT)" & _
                " LEFT OUTER JOIN BENEF ON (BENEF.VPNAME='")

            ' The payee is looked up under CP_Name when CP_Type is not 1, and under Entity_Name
            ' otherwise. The same choice is repeated for the second BENEF lookup further down.
            If CP_Type <> 1 Then
                sbSql.Append(CP_Name)
            Else
                sbSql.Append(Entity_Name)
            End If

            sbSql.Append("' and BENEF.BENEF_NAME=N'") : sbSql.Append(p_hashVal("PAYE").ToString().Replace("'", "''").Trim) : sbSql.Append("')" & _
                " WHERE CAT_TRANS_PAY.IDCAT=") : sbSql.Append(m_NumericSqlLiteral(p_hashVal("IDCAT").ToString()))
            ' The extra clause from GetCatTransPayClauseForOp limits which categories count for
            ' type "7". It receives the entity name returned by ImplCPEntityName.
            sbSql.Append(" AND ") : sbSql.Append(GetCatTransPayClauseForOp("7", "CAT_TRANS_PAY", CP_Type, objImplORDERPAY.ImplCPEntityName(Entity_Name, p_oCmd), Entity_Name))
            objImplORDERPAY = Nothing

            Try

                p_oCmd.CommandText = sbSql.ToString()
                rs = p_oCmd.Execute(Type.Missing, Type.Missing, -1)
                sbSql.Remove(0, sbSql.Length)

            Catch oExcept As Exception

                rs = Nothing
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_ERREUR_DE_R", oExcept.Message, p_hwdRjFile, "op")
                p_blnSuccess = False
                Exit Sub

            End Try

            ' Categorie non trouvéé
            If rs.EOF = True Then
                rs.Close()
                rs = Nothing
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_CATEGORIE_DE_TRA", "", p_hwdRjFile, "op")
                p_blnSuccess = False
                Exit Sub
            End If

            ' DBNull.ToString gives "", so a missing option falls back to 0. For example, with no
            ' OPT_IMPORT2 row all three options become 0, and the branch below that requires a
            ' known payee is taken.
            If String.IsNullOrEmpty(rs.Fields("MAJAUTBENEF").Value.ToString) Then
                intMajAutBenef = 0
            Else
                intMajAutBenef = CInt(rs.Fields("MAJAUTBENEF").Value)
            End If

            If String.IsNullOrEmpty(rs.Fields("CONVRIBTIERS").Value.ToString) Then
                intConvRibTiers = 0
            Else
                intConvRibTiers = CInt(rs.Fields("CONVRIBTIERS").Value)
            End If

            If String.IsNullOrEmpty(rs.Fields("DEDUCTCODEBIC").Value.ToString) Then
                intDeductCodeBic = 0
            Else
                intDeductCodeBic = CInt(rs.Fields("DEDUCTCODEBIC").Value)
            End If

            ' If no payee matched, both strings are "". An empty strBenefRib later rejects the row
            ' with IDS_PAYE_INEXIS when the known-payee branch is taken.
            strBenefNonRes = rs.Fields("BENEF_NON_RESIDENT").Value.ToString
            strBenefRib = rs.Fields("BENEF_RIB").Value.ToString()

            ' Verify that the PAYE is active 
            If Not rs.Fields("VALIDTIERS").Value Is DBNull.Value Then

                If CInt(rs.Fields("VALIDTIERS").Value) = 0 Then

                    rs.Close()
                    rs = Nothing
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_PAYE_NON_ACTIF", "", p_hwdRjFile, "op")
                    p_blnSuccess = False
                    Exit Sub

                End If

            End If

            rs.Close()
            rs = Nothing


            ' Verifier que le compte est dans le donorder

            strTemp = p_hashVal("DONORDRE").ToString()

            ' Verifier que le donorder existe bien dans sign_ent

            If String.Compare(strTemp, Entity_Name) <> 0 Then
                ' DONORDRE must equal Entity_Name exactly, which is case-sensitive and untrimmed.
                ' The SIGN_ENT lookup below therefore searches for the entity itself.
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_DONNEUR_DIFF", "", p_hwdRjFile, "op")
                p_blnSuccess = False
                Exit Sub
            End If

            ' On cherche le Donneur d'ordre et le CAT dans SIGN_ENT (Signataire de la tranction) 
            If Not String.IsNullOrEmpty(strTemp) Then
                ' Only the existence of a SIGN_ENT row matters here. NONRESIDENT is selected but
                ' not read.
                sbSql.Append("SELECT NONRESIDENT from SIGN_ENT where VPNAME = '") : sbSql.Append(strTemp.Replace("'", "''").Trim()) : sbSql.Append("'")
                Try
                    p_oCmd.CommandText = sbSql.ToString()
                    rs = p_oCmd.Execute(Type.Missing, Type.Missing, -1)
                    sbSql.Remove(0, sbSql.Length)
                Catch oExcept As Exception

                    rs = Nothing
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_ERREUR_DE_R", oExcept.Message, p_hwdRjFile, "op")
                    p_blnSuccess = False
                    Exit Sub
                End Try

                If rs.EOF = True Then
                    rs.Close()
                    rs = Nothing
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_DONNEUR_DOR", "", p_hwdRjFile, "op")
                    p_blnSuccess = False
                    Exit Sub
                End If
                rs.Close()
                rs = Nothing
            Else
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_DONNEUR_DORD", "", p_hwdRjFile, "op")
                p_blnSuccess = False
                Exit Sub
            End If


            ' verifier le code INTERBIC du PAYE 
            If intMajAutBenef = 0 OrElse (CP_Type <> 1 AndAlso CP_Name <> "") Then

                ' verifier que le beneficiaire n'est pas null
                If String.IsNullOrEmpty(p_hashVal("PAYE").ToString) Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_PAYE_NON_RE", "", p_hwdRjFile, "op")
                    p_blnSuccess = False
                    Exit Sub
                End If

                If String.IsNullOrEmpty(strBenefRib) Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_PAYE_INEXIS", "", p_hwdRjFile, "op")
                    p_blnSuccess = False
                    Exit Sub
                End If

                ' The row's IDTRSVIR is matched against BENEF_TMP.IDTRSOP. A non-numeric IDTRSVIR
                ' becomes NULL, finds nothing, and ends in IDS_IDENTIFIANT_BANC.
                sbSql.Append("SELECT BENEF_RIB FROM BENEF_TMP WHERE IDTRSOP = ") : sbSql.Append(m_NumericSqlLiteral(p_hashVal("IDTRSVIR").ToString()))
                Try
                    p_oCmd.CommandText = sbSql.ToString()
                    rs = p_oCmd.Execute(Type.Missing, Type.Missing, -1)
                    sbSql.Remove(0, sbSql.Length)
                Catch oExcept As Exception
                    rs = Nothing
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_ERREUR_DE_R", oExcept.Message, p_hwdRjFile, "op")
                    p_blnSuccess = False
                    Exit Sub
                End Try

                If rs.EOF = True Then
                    strTemp = ""
                Else
                    strTemp = rs.Fields("BENEF_RIB").Value.ToString()
                End If
                rs.Close()
                rs = Nothing

                ' Verifier que le code iterbic du beneficiaire du fichier est le code du PAYE de la base 
                If String.IsNullOrEmpty(strTemp) Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_IDENTIFIANT_BANC", "", p_hwdRjFile, "op")
                    p_blnSuccess = False
                    Exit Sub
                End If

                ' The RIB from BENEF_TMP must equal the stored BENEF_RIB exactly, with the same
                ' case and no trimming.
                If String.Compare(strTemp, strBenefRib) <> 0 Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_IDENTIFIANT_BANCA", "", p_hwdRjFile, "op")
                    p_blnSuccess = False
                    Exit Sub
                End If

            Else
                ' verifier que le beneficiaire n'est pas null OU vide
                If CP_Type = 1 Then
                    ' This call receives the RIB-conversion and BIC-deduction options read from
                    ' OPT_IMPORT2, plus the payee's non-resident flag. Afterwards only
                    ' m_blnIsAeMotif is inspected here.
                    m_CtrlIIBenefFromVirImp(p_hashVal, m_blnIsAeMotif, p_oCmd, p_i, intConvRibTiers, intDeductCodeBic, p_hwdRjFile, "op", strBenefNonRes, p_hwdRptFile, strBenefInfo, 140)
                    If m_blnIsAeMotif Then
                        p_blnSuccess = False
                        Exit Sub
                    End If
                End If

            End If

            ' On dewmande a la table SIGN_ENT si le PAYEUR existe
            ' SIGN_ENT permet de comprendre le signataire associé au Donneur d'ordre
            strTemp = p_hashVal("PAYEUR").ToString()
            ' PAYEUR must also have a SIGN_ENT row. As before, only the presence of a row is
            ' checked.
            sbSql.Append("SELECT NONRESIDENT from SIGN_ENT where VPNAME = '") : sbSql.Append(strTemp.Replace("'", "''").Trim()) : sbSql.Append("'")

            Try
                p_oCmd.CommandText = sbSql.ToString()
                rs = p_oCmd.Execute(Type.Missing, Type.Missing, -1)
                sbSql.Remove(0, sbSql.Length)
            Catch oExcept As Exception

                rs = Nothing
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_ERREUR_DE_R", oExcept.Message, p_hwdRjFile, "op")
                p_blnSuccess = False
                Exit Sub

            End Try

            If rs.EOF = True Then
                ' le payeur doit etre dans SIGN_ENT
                rs.Close()
                rs = Nothing
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_PAYEUR_INEX", "", p_hwdRjFile, "op")
                p_blnSuccess = False
                Exit Sub
            End If
            rs.Close()
            rs = Nothing


            ' verifier le type de compte du compte a débiter

            sbSql.Append("SELECT TYPE_CPTE.TYPE_TRANSACTION, TYPE_CPTE.CATEGORIE_COMPTE, CPTE.AS_TRANSITION_CPTE from CPTE,TYPE_CPTE,AGENCE,DEVISE " & _
                "where TYPE_CPTE.NOM_COMPTE=CPTE.NOM_COMPTE and CPTE.DEVISE=DEVISE.DEVISE and CPTE.CODEAGENCE=AGENCE.CODEAGENCE" & _
                " and VPNAME = '") : sbSql.Append(Entity_Name) : sbSql.Append("' and COMPTE=N'") : sbSql.Append(p_hashVal("ACCT_FROM").ToString().Replace("'", "''")) : sbSql.Append("'")

            Try
                p_oCmd.CommandText = sbSql.ToString()
                rs = p_oCmd.Execute(Type.Missing, Type.Missing, -1)
                sbSql.Remove(0, sbSql.Length)
            Catch oExcept As Exception

                rs = Nothing
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_ERREUR_DE_R", oExcept.Message, p_hwdRjFile, "op")
                p_blnSuccess = False
                Exit Sub

            End Try

            If rs.EOF = True Then
                ' le compte a debiter n'existe pas
                rs.Close()
                rs = Nothing
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_COMPTE_A_DEBIT", "", p_hwdRjFile, "op")
                p_blnSuccess = False
                Exit Sub
            End If

            ' pour les comptes associés a des categorie de remise de virement il faut avoir soit
            ' VIREMENT EXTERIEUR MULTI OU VIREMENT EXTERIEUR UNI
            If CInt(rs.Fields("TYPE_TRANSACTION").Value) <> 2 AndAlso CInt(rs.Fields("TYPE_TRANSACTION").Value) <> 3 Then
                rs.Close()
                rs = Nothing
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_CPTDB_TYPE", "", p_hwdRjFile, "op")
                p_blnSuccess = False
                Exit Sub
            End If

            ' la categorie de ce compte doit etre 2
            If CInt(rs.Fields("CATEGORIE_COMPTE").Value) <> 2 Then
                rs.Close()
                rs = Nothing
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_TYPECPT_INC", "", p_hwdRjFile, "op")
                p_blnSuccess = False
                Exit Sub
            End If

            ' AS_TRANSITION_CPTE must be nonzero. As above, a null value goes to the outer Catch
            ' and raises [3011].
            If CInt(rs.Fields("AS_TRANSITION_CPTE").Value) = 0 Then
                rs.Close()
                rs = Nothing
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_NOT_ACCT_TRANSI", "", p_hwdRjFile, "op")
                p_blnSuccess = False
                Exit Sub
            End If

            rs.Close()
            rs = Nothing

            ' *** Controles Integrite   ***
            ' verifier que le nom du beneficiaire n'est pas stocké dans une autre collone 
            If String.IsNullOrEmpty(p_hashVal("BENEF_NAME").ToString()) Then
                p_hashVal("BENEF_NAME") = p_hashVal("BENEF_LABEL").ToString
            End If

            strTemp = p_hashVal("BENEF_NAME").ToString()

            If String.IsNullOrEmpty(strTemp) Then
                p_hashVal("BENEF_NAME") = p_hashVal("PAYE").ToString()
            ElseIf String.Compare(strTemp.Trim, p_hashVal("PAYE").ToString) <> 0 Then
                ' A trimmed name that differs from PAYE must be a separate BENEF under the same
                ' VPNAME choice as before. That payee must exist and be active.
                sbSql.Append("SELECT BENEF_NON_RESIDENT,VALIDTIERS from BENEF where BENEF_NAME = N'") : sbSql.Append(strTemp.Replace("'", "''").Trim) : sbSql.Append("' and VPNAME = '")
                If CP_Type <> 1 Then
                    sbSql.Append(CP_Name)
                Else
                    sbSql.Append(Entity_Name)
                End If
                sbSql.Append("'")

                Try

                    p_oCmd.CommandText = sbSql.ToString()
                    rs = p_oCmd.Execute(Type.Missing, Type.Missing, -1)
                    sbSql.Remove(0, sbSql.Length)

                Catch oExcept As Exception

                    rs = Nothing
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_ERREUR_DE_R", oExcept.Message, p_hwdRjFile, "op")
                    p_blnSuccess = False
                    Exit Sub

                End Try

                ' le tiers paye n'existe pas
                If rs.EOF = True Then
                    rs.Close()
                    rs = Nothing
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_PAY_TIERS_INEXISTANT", "", p_hwdRjFile, "op")
                    p_blnSuccess = False
                    Exit Sub
                End If

                ' verifier que le paye est valide (n'a pas été suprimé)

                If CInt(rs.Fields("VALIDTIERS").Value) = 0 Then
                    rs.Close()
                    rs = Nothing
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_BENEF_NON_ACTIF", "", p_hwdRjFile, "op")
                    p_blnSuccess = False
                    Exit Sub

                End If

                rs.Close()
                rs = Nothing

            End If


            ' verifier que le userreference n'est pas null ou vide
            ' alors qu'il est mandatory
            intMaxLength = 128
            strTemp = p_hashVal("USER_REFERENCE").ToString()

            ' USER_REFERENCE is required and limited to 128 characters. A 129-character value is
            ' rejected with IDS_LONGUEUR_RE and "128" as detail.
            If intMaxLength > 0 And String.IsNullOrEmpty(strTemp) Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_USERREFERENCE_N", "", p_hwdRjFile, "op")
                p_blnSuccess = False
                Exit Sub
            End If

            If strTemp.Length > intMaxLength Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_RE", intMaxLength.ToString(), p_hwdRjFile, "op")
                p_blnSuccess = False
                Exit Sub
            End If


            ' verifier que le reference n'est pas null ou vide
            ' alors qu'il est mandatory
            intMaxLength = 35
            strTemp = p_hashVal("REFERENCE").ToString()

            ' REFERENCE is required and limited to 35 characters, and it uses the same length code
            ' as USER_REFERENCE.
            If intMaxLength > 0 And String.IsNullOrEmpty(strTemp) Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_REFERENCE_N", "", p_hwdRjFile, "op")
                p_blnSuccess = False
                Exit Sub
            End If

            If strTemp.Length > intMaxLength Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_RE", intMaxLength.ToString(), p_hwdRjFile, "op")
                p_blnSuccess = False
                Exit Sub
            End If

            ' verifier que le montant n'est pas null ou vide et qu'il est valide

            intMaxLength = 18
            strTemp = p_hashVal("AMOUNT").ToString()

            If String.IsNullOrEmpty(strTemp) Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MONTANT_DE_", "", p_hwdRjFile, "op")
                p_blnSuccess = False
                Exit Sub
            End If

            ' The length limit applies to the Double's text, not to the raw input: "00012.50"
            ' becomes "12.5", length 4. CDbl uses the current culture. Text it cannot parse is
            ' rejected as IDS_MONTANT_DE_T.
            Try
                strTemp = CDbl(strTemp).ToString
            Catch Exp As InvalidCastException
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MONTANT_DE_T", "", p_hwdRjFile, "op")
                p_blnSuccess = False
                Exit Sub
            End Try

            If strTemp.Length > intMaxLength Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_MO", intMaxLength.ToString(), p_hwdRjFile, "op")
                p_blnSuccess = False
                Exit Sub
            End If

            ' IsValidAmount sees the reformatted Double text, not the raw input. The raw AMOUNT in
            ' p_hashVal is left unchanged and is what gets inserted and logged.
            If Not IsValidAmount(strTemp) Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MONTANT_DE_T", "", p_hwdRjFile, "op")
                p_blnSuccess = False
                Exit Sub
            End If

            ' verifier que le code devise n'est pas null ou vide et qu'il est dans le bon format 
            strTemp = p_hashVal("CURRENCY_AMOUNT").ToString()

            If String.IsNullOrEmpty(strTemp) Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_DEVISE_NON_", "", p_hwdRjFile, "op")
                p_blnSuccess = False
                Exit Sub
            End If

            ' CURRENCY_AMOUNT must be non-empty and must pass IsCurrencyCode, and each case has
            ' its own rejection code.
            If Not IsCurrencyCode(strTemp) Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_CODE_DEVISE_", "", p_hwdRjFile, "op")
                p_blnSuccess = False
                Exit Sub
            End If

            ' verifier que la date d'execution  n'est pas null ou vide et qu'elle est dans le bon format
            strTemp = p_hashVal("OP_DATE").ToString()

            If String.IsNullOrEmpty(strTemp) Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_DATE_DEXECUTION", "", p_hwdRjFile, "op")
                p_blnSuccess = False
                Exit Sub
            End If

            ' OP_DATE must be non-empty and accepted by IsValidDate before the length cap below is
            ' applied.
            If Not IsValidDate(strTemp) Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FORMAT_DATE", "", p_hwdRjFile, "op")
                p_blnSuccess = False
                Exit Sub
            End If


            intMaxLength = 140
            If strTemp.Length > intMaxLength Then
                ' This length rejection is tagged "vdom", while every other rejection in this
                ' method uses "op".
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_MOT", intMaxLength.ToString(), p_hwdRjFile, "vdom")
                p_blnSuccess = False
                Exit Sub
            End If

            ' Increment DateTime
            m_objDateTime = m_objDateTime.AddSeconds(1)
            ' The backslashes escape t, s and the quotes, so the value is an ODBC timestamp
            ' escape, {ts '…'}. Advancing the clock one second per accepted row keeps the later
            ' lookup by RANDOM, IDBATCH and DATE_TIME_CREAT unique within a batch.
            p_hashVal("DATE_TIME_CREAT") = m_objDateTime.ToString("{\t\s \'yyyy-MM-dd HH:mm:ss\'}", DateTimeFormatInfo.InvariantInfo)

            ' generex de l'insert
            ienum = p_hashVal.GetEnumerator
            ' Every key except the five listed becomes a column. Hashtable order is unspecified,
            ' but columns and values stay aligned because both come from the same iteration.
            Do While ienum.MoveNext
                If String.Compare(ienum.Key.ToString, "IDTRSVIR") <> 0 AndAlso _
                    String.Compare(ienum.Key.ToString, "PAYEE_GROUP") <> 0 AndAlso _
                    String.Compare(ienum.Key.ToString, "NUMTRN") <> 0 AndAlso String.Compare(ienum.Key.ToString, "LIB_REMISE") <> 0 AndAlso _
                    String.Compare(ienum.Key.ToString, "BENEF_LABEL") <> 0 Then

                    strTemp = ""

                    If sbColumns.Length = 0 Then
                        sbColumns.Append(ienum.Key.ToString())
                    Else
                        sbColumns.Append(",") : sbColumns.Append(ienum.Key.ToString())
                    End If

                    If String.Compare(ienum.Key.ToString, "REC_DATE") = 0 Then
                        ' REC_DATE is sent as the ODBC function now(), so the database supplies
                        ' the time. DATE_TIME_CREAT is already an escape and is sent unformatted.
                        strTemp = "{fn now()}"
                    ElseIf String.Compare(ienum.Key.ToString, "DATE_TIME_CREAT") = 0 Then
                        strTemp = ienum.Value.ToString
                    Else
                        strTemp = ienum.Value.ToString
                        ' The column's type name comes from p_hashType. An included key with no
                        ' entry there makes ToString on Nothing throw, and that reaches the outer
                        ' Catch.
                        FormatValue(strTemp, p_hashType.Item(ienum.Key.ToString).ToString())

                    End If

                    If sbValues.Length = 0 Then
                        sbValues.Append(strTemp.ToString())
                    Else
                        sbValues.Append(",") : sbValues.Append(strTemp.ToString())
                    End If

                End If

            Loop
            sbSql.Append(" INSERT INTO ORDERPAYDATA (") : sbSql.Append(sbColumns.ToString()) : sbSql.Append(") VALUES (") : sbSql.Append(sbValues) : sbSql.Append(")")

            ' Execute an INSERT
            p_oCmd.CommandText = sbSql.ToString()
            ' adExecuteNoRecords tells ADO that the INSERT returns no rows.
            p_oCmd.Execute(Type.Missing, Type.Missing, ExecuteOptionEnum.adExecuteNoRecords)
            sbSql.Remove(0, sbSql.Length)

            ' récuperer l'IDTRSVIR grâce au RANDOM ET L'IDBATCH
            sbSql.Append("select IDTRSVIR from ORDERPAYDATA where RANDOM = ") : sbSql.Append(m_NumericSqlLiteral(p_hashVal("RANDOM").ToString()))
            ' DATE_TIME_CREAT is appended as the same ODBC escape that was inserted, so it
            ' compares against the stored creation time.
            sbSql.Append(" AND IDBATCH = ") : sbSql.Append(p_lngIdBatch.ToString) : sbSql.Append(" AND DATE_TIME_CREAT = ") : sbSql.Append(p_hashVal("DATE_TIME_CREAT").ToString())

            p_oCmd.CommandText = sbSql.ToString()
            rs = p_oCmd.Execute(Type.Missing, Type.Missing, -1)
            sbSql.Remove(0, sbSql.Length)

            ' If the lookup returns no row, reading Fields at EOF throws and reaches the outer
            ' Catch. If it returns several rows, the first one is used.
            Dim lngIdTrsVir As Long = CLng(rs.Fields("IDTRSVIR").Value)
            rs.Close()
            rs = Nothing

            ' update the table LOG_ENTITY and LOG_OPEN
            m_UpdateStatus(p_oCmd, lngIdTrsVir.ToString(), p_hashVal("STATUS").ToString(), _
              p_hashVal("ACCT_FROM").ToString(), p_hashVal("AMOUNT").ToString(), _
              p_hashVal("CURRENCY_AMOUNT").ToString(), p_hashVal("OP_DATE").ToString(), p_hashVal("BENEF_NAME").ToString, _
              p_hashVal("PAYE").ToString(), p_hashVal("OP_DATE").ToString(), "op")

            ' gerer les infactures facture de la remise
            If CInt(p_hashVal("NBR_FACTURE")) > 0 Then
                Dim l_HashNameMappingFacture As New Hashtable(5)
                l_HashNameMappingFacture.Add("vxinvoicelibstructured", "opinvoicelibstructured")
                l_HashNameMappingFacture.Add("vxinvoicerefstructured", "opinvoicerefstructured")
                l_HashNameMappingFacture.Add("vxinvoicedatestructured", "opinvoicedatestructured")
                l_HashNameMappingFacture.Add("vxinvoiceamountstructured", "opinvoiceamountstructured")
                l_HashNameMappingFacture.Add("vxinvoicebenefrefstructured", "opinvoicebenefrefstructured")
                l_HashNameMappingFacture.Add("vxinvoicebenefref", "opinvoicebenefref")
                l_HashNameMappingFacture.Add("vxinvoicexmltype", "opinvoicexmltype")
                l_HashNameMappingFacture.Add("vxinvoicexmltypeforpayee", "opinvoicexmltypeforpayee")
                l_HashNameMappingFacture.Add("vxinvoiceaddinfo", "opinvoiceaddinfo")
                p_blnSuccess = True
                m_CtrlII_invoices(l_HashNameMappingFacture, p_hashVal, p_oCmd, p_blnSuccess, p_hwdRjFile, p_i, p_lngIdBatch, "op", "", lngIdTrsVir)
                l_HashNameMappingFacture = Nothing
                If Not p_blnSuccess Then
                    Exit Sub
                End If
            End If

            ienum = Nothing
            sbColumns = Nothing
            sbValues = Nothing
            strTemp = Nothing
            strBenefNonRes = Nothing
            strBenefRib = Nothing
            strBenefInfo = Nothing
            p_blnSuccess = True

        Catch oExcept As Exception

            ' The recordset is released through FreeDbContext before rethrowing. WriteStackTrace
            ' is shared state, so only the first such error carries the stack trace inside <!--
            ' -->, and later ones carry the message only.
            FreeDbContext(rs, Nothing, Nothing, 0)
            sbColumns = Nothing
            sbValues = Nothing
            strTemp = Nothing
            strBenefInfo = Nothing
            strBenefNonRes = Nothing
            strBenefRib = Nothing
            objImplORDERPAY = Nothing
            ienum = Nothing


            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[3011]" & oExcept.Message & "<!--" & oExcept.StackTrace & "-->")
            Else
                RaiseComException("[3011]" & oExcept.Message)
            End If

        End Try
    End Sub

    ' Renvoie la valeur numerique telle quelle pour la requete, ou NULL si elle n'est pas numerique
    Private Function m_NumericSqlLiteral(ByVal p_strValue As String) As String
        Dim decValue As Decimal
        If p_strValue Is Nothing Then
            Return "NULL"
        End If
        Dim strValue As String = p_strValue.Trim()
        ' Only an optional leading sign and a decimal point are allowed, read in the invariant
        ' culture. For example, " 12.5 " gives 12.5, while "1,000", "1e3" and "" give NULL.
        If Decimal.TryParse(strValue, NumberStyles.AllowLeadingSign Or NumberStyles.AllowDecimalPoint, CultureInfo.InvariantCulture, decValue) Then
            ' The trimmed text is returned rather than the parsed Decimal, so "007" is sent as
            ' 007.
            Return strValue
        End If
        Return "NULL"
    End Function

    ' Cette fonction permet de déterminer si le pays du bénéficiaire marque un motif A&E
    Private Function m_IsAeEcoMotif(ByVal p_strBankCountryPaye As String, ByVal p_strCodeBICPaye As String) As Boolean

        ' Code A&E modifié en 6.4.0 pour prendre en compte le pays du bénéficiaire plutôt que le code devise
        Dim m_blnIsAeEcoMotif As Boolean = False

        ' A supplied country takes precedence. For example, country "FR" with BIC XXXXAE22 gives
        ' False, because the BIC is read only when the country is empty. The comparison ignores
        ' case, so "ae" counts.
        If Not String.IsNullOrEmpty(p_strBankCountryPaye) Then
            If String.Compare(p_strBankCountryPaye, "AE", True) = 0 Then
                m_blnIsAeEcoMotif = True
            End If
        Else

            ' Pays par déduction via le BIC
            If Not String.IsNullOrEmpty(p_strCodeBICPaye) AndAlso p_strCodeBICPaye.Length >= 6 Then
                ' In a BIC, characters five and six hold the country, so XXXXAE22 gives True. A
                ' BIC shorter than six characters gives False.
                If String.Compare(p_strCodeBICPaye.Substring(4, 2), "AE", True) = 0 Then
                    m_blnIsAeEcoMotif = True
                End If
            End If

        End If

        Return m_blnIsAeEcoMotif

    End Function

#End Region

End Class
