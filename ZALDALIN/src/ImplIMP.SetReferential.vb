' Writes one reference record, held as column-to-value pairs in p_oHashValue, into the payment
' reference tables through an ADO command supplied by the caller. p_strTypeRef selects the target
' table, and for the payee-side types p_strVirType also takes part in that choice. Each branch
' runs a COUNT query on the record's key and sets strAction to UPDATE when a row exists. It then
' has m_CreateSqlRequest fill the field and value builders and runs an UPDATE or an INSERT. One
' command object and one SQL builder serve every statement, so each step clears the text and
' parameters before the next one. Non-vts beneficiaries and payees go through RecordBenef instead,
' after any account-row change, and every failure is raised as a COM error coded [2033].
Imports ADODB
Imports System.Text

Imports RALMEDEX

Imports System.Runtime.InteropServices
Imports RALMEDEX.DATA

Imports System.Data.SqlClient
Imports RALMEDEX.XMLDatas
Imports RALMEDEX.Application


Partial Public Class ImplIMP
    Inherits BASE

    ''' <summary>
    ''' p_oHashType is only passed on to m_CreateSqlRequest and RecordBenef. Type names and the vts
    ''' check use String.Compare, which is case-sensitive, so "Bank" or "VTS" match no branch. A
    ''' type that matches no branch, such as AGENCEPAYEE with a non-vts transfer type, returns
    ''' without any database call.
    ''' </summary>
    Private Sub m_SetReferential(ByRef p_oHashValue As Hashtable, ByRef p_oHashType As Hashtable, ByVal p_strTypeRef As String, ByRef p_oCmd As Command, ByVal p_strVirType As String)

        Dim ostrsql As New Text.StringBuilder(128)
        Dim orstTmp As Recordset = Nothing
        Dim strFields As New Text.StringBuilder(256)
        Dim strValues As New Text.StringBuilder(256)
        ' strAction starts as CREATE and becomes UPDATE only when a count query finds a row. It
        ' chooses between the UPDATE and INSERT forms and is also handed to m_CreateSqlRequest, so
        ' it must be settled before that call.
        Dim strAction As String = "CREATE"

        Try

            ' Bank parties are DTSPAYPARTIES rows with TYPE_PARTENAIRE = 1, looked up by VPNAME.
            If String.Compare(p_strTypeRef, "BANK") = 0 Then

                ostrsql.Append("SELECT COUNT(*) AS CNT FROM DTSPAYPARTIES WHERE VPNAME = ? AND TYPE_PARTENAIRE = 1")

                p_oCmd.CommandText = ostrsql.ToString()
                ' The parameter binds by position to the single ? placeholder as a fixed-length
                ' wide string of 128 characters. A missing VPNAME key makes ToString fail on
                ' Nothing, which ends in the [2033] error.
                p_oCmd.Parameters.Append(p_oCmd.CreateParameter("VPNAME", ADODB.DataTypeEnum.adWChar, ADODB.ParameterDirectionEnum.adParamInput, 128, p_oHashValue("VPNAME").ToString()))

                orstTmp = p_oCmd.Execute()

                ' The builder and the parameter are cleared right after the SELECT because the
                ' same command then runs the UPDATE or INSERT, whose text has no placeholders; a
                ' leftover parameter would be sent along with it.
                ostrsql.Remove(0, ostrsql.Length)
                p_oCmd.Parameters.Delete("VPNAME")

                ' COUNT(*) returns exactly one row, so CNT is read without an EOF check; any count
                ' above zero, duplicates included, selects UPDATE.
                If CInt(orstTmp.Fields("CNT").Value) > 0 Then strAction = "UPDATE"

                orstTmp.Close()
                orstTmp = Nothing

                ' m_CreateSqlRequest fills strFields and strValues. Below, strFields serves as the
                ' SET list of an update or the column list of an insert, and strValues as the
                ' VALUES list.
                m_CreateSqlRequest(p_oHashValue, p_oHashType, strFields, strValues, strAction, ",VPNAME,TYPE_AUTRE_IDENT,ACTIONUSER,EMET_INTERCHANGE,TYPE_PARTENAIRE,NONRESIDENT,IS_CP,AS_TRANSITION,")

                If String.Compare(strAction, "UPDATE") = 0 Then

                    ' When no fields come back nothing is run, so an UPDATE with an empty SET
                    ' clause is never sent.
                    If Not String.IsNullOrWhiteSpace(strFields.ToString()) Then

                        ostrsql.Append(" UPDATE DTSPAYPARTIES SET ")
                        ostrsql.Append(strFields.ToString())
                        ostrsql.Append(" WHERE VPNAME = N'")
                        ' Doubling each single quote keeps the value inside the N'...' literal, so
                        ' A'B becomes A''B; the N prefix makes the literal Unicode.
                        ostrsql.Append(p_oHashValue("VPNAME").ToString().Replace("'", "''"))
                        ostrsql.Append("' AND TYPE_PARTENAIRE = 1")

                        p_oCmd.CommandText = ostrsql.ToString()

                        p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

                    End If

                Else

                    ' With no existing row, the INSERT uses strFields as the column list and
                    ' strValues as the value list, in the order m_CreateSqlRequest built them.
                    ostrsql.Append(" INSERT INTO DTSPAYPARTIES (")
                    ostrsql.Append(strFields.ToString())
                    ostrsql.Append(") VALUES (")
                    ostrsql.Append(strValues)
                    ostrsql.Append(")")

                    p_oCmd.CommandText = ostrsql.ToString()

                    p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

                End If

            ElseIf String.Compare(p_strTypeRef, "AGENCEPAYOR") = 0 _
                    OrElse (String.Compare(p_strTypeRef, "AGENCEPAYEE") = 0 AndAlso String.Compare(p_strVirType, "vts") = 0) Then

                ' An agency needs its bank as a party row, so the bank is looked up by the
                ' agency's LIBBANK value, not by VPNAME, and inserted first when absent.
                ' AGENCEPAYEE reaches this branch only for vts transfers.
                ostrsql.Append("SELECT COUNT(*) AS CNT FROM DTSPAYPARTIES WHERE VPNAME = ? AND TYPE_PARTENAIRE = 1")

                p_oCmd.CommandText = ostrsql.ToString()
                p_oCmd.Parameters.Append(p_oCmd.CreateParameter("VPNAME", ADODB.DataTypeEnum.adWChar, ADODB.ParameterDirectionEnum.adParamInput, 128, p_oHashValue("LIBBANK").ToString()))

                orstTmp = p_oCmd.Execute()

                ostrsql.Remove(0, ostrsql.Length)
                p_oCmd.Parameters.Delete("VPNAME")

                If CInt(orstTmp.Fields("CNT").Value) > 0 Then strAction = "UPDATE"

                orstTmp.Close()
                orstTmp = Nothing

                'ajout de la banque avant insertion de l'agence --add comme parent de l'agence
                If String.Compare(strAction, "UPDATE") = 0 Then

                    ' The bank exists, so nothing is written for it. strAction goes back to CREATE
                    ' so that the agency decision below depends only on the agency count; keeping
                    ' UPDATE would send an update for an agency that is not there.
                    strAction = "CREATE"

                Else
                    'c'est un insert
                    ostrsql.Append("INSERT INTO DTSPAYPARTIES (VPNAME,TYPE_PARTENAIRE,IS_CP,ACTIONUSER,NONRESIDENT,TYPE_AUTRE_IDENT,EMET_INTERCHANGE) VALUES (N'")
                    ostrsql.Append(p_oHashValue("LIBBANK").ToString().Replace("'", "''"))
                    ostrsql.Append("',1,0,N'$SYSTEM$',0,0,0)")

                    p_oCmd.CommandText = ostrsql.ToString()
                    ' The builder is emptied before Execute here, and it was already emptied at
                    ' the bank count on the other path, so the agency SELECT starts from empty
                    ' text either way.
                    ostrsql.Remove(0, ostrsql.Length)

                    p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                End If

                ' Agencies are looked up in DTSPAYAGENCE by CODEAGENCE alone, bound as a
                ' 20-character parameter.
                ostrsql.Append("SELECT COUNT(*) AS CNT FROM DTSPAYAGENCE WHERE CODEAGENCE = ?")

                p_oCmd.CommandText = ostrsql.ToString()
                p_oCmd.Parameters.Append(p_oCmd.CreateParameter("CODEAGENCE", ADODB.DataTypeEnum.adWChar, ADODB.ParameterDirectionEnum.adParamInput, 20, p_oHashValue("CODEAGENCE").ToString()))

                orstTmp = p_oCmd.Execute()

                ostrsql.Remove(0, ostrsql.Length)
                p_oCmd.Parameters.Delete("CODEAGENCE")

                If CInt(orstTmp.Fields("CNT").Value) > 0 Then strAction = "UPDATE"

                orstTmp.Close()
                orstTmp = Nothing

                ' The field and value builders are filled only once per call, here for the agency.
                ' The bank insert above was written by hand and does not use them.
                m_CreateSqlRequest(p_oHashValue, p_oHashType, strFields, strValues, strAction, ",CODEAGENCE,VPNAME_ORIGIN,VISIBILITY,IDBIC,LIBBANK,CODEPAYS,")

                If String.Compare(strAction, "UPDATE") = 0 Then

                    If Not String.IsNullOrWhiteSpace(strFields.ToString()) Then

                        ostrsql.Append(" UPDATE DTSPAYAGENCE SET ")
                        ostrsql.Append(strFields.ToString())
                        ostrsql.Append(" WHERE CODEAGENCE = N'")
                        ostrsql.Append(p_oHashValue("CODEAGENCE").ToString().Replace("'", "''"))
                        ostrsql.Append("'")

                        p_oCmd.CommandText = ostrsql.ToString()

                        p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

                    End If

                Else

                    ostrsql.Append(" INSERT INTO DTSPAYAGENCE (")
                    ostrsql.Append(strFields.ToString())
                    ostrsql.Append(") VALUES (")
                    ostrsql.Append(strValues)
                    ostrsql.Append(")")

                    p_oCmd.CommandText = ostrsql.ToString()

                    p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

                End If

            ElseIf String.Compare(p_strTypeRef, "ORDERING") = 0 _
                   OrElse String.Compare(p_strTypeRef, "PAYOR") = 0 _
                   OrElse (String.Compare(p_strTypeRef, "BENEFICIARY") = 0 AndAlso String.Compare(p_strVirType, "vts") = 0) _
                   OrElse (String.Compare(p_strTypeRef, "PAYEE") = 0 AndAlso String.Compare(p_strVirType, "vts") = 0) Then

                ' Ordering parties, payors and, for vts transfers, beneficiaries and payees are
                ' party rows with TYPE_PARTENAIRE = 2. Both the count and the UPDATE filter on
                ' that value, which keeps them apart from a bank with the same VPNAME.
                ostrsql.Append("SELECT COUNT(*) AS CNT FROM DTSPAYPARTIES WHERE VPNAME = ? AND TYPE_PARTENAIRE = 2")

                p_oCmd.CommandText = ostrsql.ToString()
                p_oCmd.Parameters.Append(p_oCmd.CreateParameter("VPNAME", ADODB.DataTypeEnum.adWChar, ADODB.ParameterDirectionEnum.adParamInput, 128, p_oHashValue("VPNAME").ToString()))

                orstTmp = p_oCmd.Execute()

                ostrsql.Remove(0, ostrsql.Length)
                p_oCmd.Parameters.Delete("VPNAME")

                If CInt(orstTmp.Fields("CNT").Value) > 0 Then strAction = "UPDATE"
                orstTmp.Close()
                orstTmp = Nothing

                m_CreateSqlRequest(p_oHashValue, p_oHashType, strFields, strValues, strAction, ",VPNAME,TYPE_PARTENAIRE,AS_TRANSITION,IS_CP,ACTIONUSER,EMET_INTERCHANGE,")

                If String.Compare(strAction, "UPDATE") = 0 Then

                    If Not String.IsNullOrWhiteSpace(strFields.ToString()) Then

                        ostrsql.Append(" UPDATE DTSPAYPARTIES SET ")
                        ostrsql.Append(strFields.ToString())
                        ostrsql.Append(" WHERE VPNAME = N'")
                        ostrsql.Append(p_oHashValue("VPNAME").ToString().Replace("'", "''"))
                        ostrsql.Append("' AND TYPE_PARTENAIRE = 2")

                        p_oCmd.CommandText = ostrsql.ToString()
                        p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

                    End If

                Else

                    ostrsql.Append(" INSERT INTO DTSPAYPARTIES (")
                    ostrsql.Append(strFields.ToString())
                    ostrsql.Append(") VALUES (")
                    ostrsql.Append(strValues)
                    ostrsql.Append(")")

                    p_oCmd.CommandText = ostrsql.ToString()
                    p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

                End If

            ElseIf String.Compare(p_strTypeRef, "CPTEPAYOR") = 0 _
                    OrElse (String.Compare(p_strTypeRef, "CPTEPAYEE") = 0 AndAlso String.Compare(p_strVirType, "vts") = 0) Then

                ' Accounts are looked up in DTSPAYCPTE by COMPTE, bound as a 50-character
                ' parameter. The steps that follow match those of the party branches.
                ostrsql.Append("SELECT COUNT(*) AS CNT FROM DTSPAYCPTE WHERE COMPTE = ?")

                p_oCmd.CommandText = ostrsql.ToString()
                p_oCmd.Parameters.Append(p_oCmd.CreateParameter("COMPTE", ADODB.DataTypeEnum.adWChar, ADODB.ParameterDirectionEnum.adParamInput, 50, p_oHashValue("COMPTE").ToString()))

                orstTmp = p_oCmd.Execute()

                ostrsql.Remove(0, ostrsql.Length)
                p_oCmd.Parameters.Delete("COMPTE")

                If CInt(orstTmp.Fields("CNT").Value) > 0 Then strAction = "UPDATE"

                orstTmp.Close()
                orstTmp = Nothing

                m_CreateSqlRequest(p_oHashValue, p_oHashType, strFields, strValues, strAction, ",COMPTE,COMPTE_ACTIF,NON_CONTROLE,CPTEFILEECLATE,CPTECOPYBD,AS_TRANSITION_CPTE,ACTIONUSER,NOM_COMPTE,")

                If String.Compare(strAction, "UPDATE") = 0 Then

                    If Not String.IsNullOrWhiteSpace(strFields.ToString()) Then

                        ostrsql.Append(" UPDATE DTSPAYCPTE SET ")
                        ostrsql.Append(strFields.ToString())
                        ostrsql.Append(" WHERE COMPTE = N'")
                        ostrsql.Append(p_oHashValue("COMPTE").ToString().Replace("'", "''"))
                        ostrsql.Append("'")

                        p_oCmd.CommandText = ostrsql.ToString()

                        p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

                    End If

                Else

                    ostrsql.Append(" INSERT INTO DTSPAYCPTE (")
                    ostrsql.Append(strFields.ToString())
                    ostrsql.Append(") VALUES (")
                    ostrsql.Append(strValues)
                    ostrsql.Append(")")

                    p_oCmd.CommandText = ostrsql.ToString()

                    p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

                End If

            ElseIf (String.Compare(p_strTypeRef, "BENEFICIARY") = 0 AndAlso String.Compare(p_strVirType, "vts") <> 0) _
                   OrElse (String.Compare(p_strTypeRef, "PAYEE") = 0 AndAlso String.Compare(p_strVirType, "vts") <> 0) Then
                ' BENEFICIARY and PAYEE RIBs
                Dim iMode As Integer = 0
                ' iMode, iNbOfCrea and bSuccess are only handed to RecordBenef, and this method
                ' does not read them back.
                Dim iNbOfCrea As Integer = 0
                Dim bSuccess As Boolean


                ' For a non-vts beneficiary, RecordBenef runs only when no DTSPAYBENEF row exists
                ' for this name under the current Entity_Name, so a beneficiary already on file is
                ' left unchanged.
                If String.Compare(p_strTypeRef, "BENEFICIARY") = 0 AndAlso String.Compare(p_strVirType, "vts") <> 0 Then

                    ostrsql.Append("SELECT COUNT(*) AS CNT FROM DTSPAYBENEF WHERE BENEF_NAME = ? AND VPNAME = ?")

                    p_oCmd.CommandText = ostrsql.ToString()
                    p_oCmd.Parameters.Append(p_oCmd.CreateParameter("BENEF_NAME", ADODB.DataTypeEnum.adWChar, ADODB.ParameterDirectionEnum.adParamInput, 35, p_oHashValue("BENEF_NAME").ToString()))
                    ' VPNAME here is the entity's own Entity_Name, not a value from the hash, so
                    ' beneficiaries are looked up per entity.
                    p_oCmd.Parameters.Append(p_oCmd.CreateParameter("VPNAME", ADODB.DataTypeEnum.adWChar, ADODB.ParameterDirectionEnum.adParamInput, 128, Me.Entity_Name))

                    orstTmp = p_oCmd.Execute()

                    ostrsql.Remove(0, ostrsql.Length)
                    p_oCmd.Parameters.Delete("BENEF_NAME")
                    p_oCmd.Parameters.Delete("VPNAME")
                    'Added test to ameliorate performance
                    'Take care of Names beneficiaries if not in DB for just one time
                    If CInt(orstTmp.Fields("CNT").Value) <= 0 Then
                        RecordBenef(p_oCmd, Nothing, bSuccess, 0, 0, p_oHashValue, p_oHashType, iMode, iNbOfCrea, 0, 0, 0)
                    End If

                    orstTmp.Close()
                    orstTmp = Nothing


                Else
                    ' bIsUpdate becomes False only when the payee's stored main RIB differs from
                    ' the incoming one. OldRIB then holds the incoming RIB, which is the key of
                    ' the DTSPAYBENEFCPTE row that is deleted and written again below.
                    Dim bIsUpdate As Boolean = True
                    Dim OldRIB As String = ""

                    ' The stored main account details are read so that, when the incoming RIB
                    ' differs, they can be copied back into the hash before RecordBenef runs.
                    ostrsql.Append("SELECT BENEF_RIB,BENEF_BANK_NAME,BENEF_RIB_TYPE,BENEF_BANK_ADDRESS,BENEF_BANK_COUNTRY,BENEF_BANK_TOWN,BANK_CODE_PROV,BANK_STATE,BENEF_BIC_CODE,BENEF_BIC_CODE1 FROM DTSPAYBENEF WHERE BENEF_NAME = ? AND VPNAME = ?")

                    p_oCmd.CommandText = ostrsql.ToString()
                    p_oCmd.Parameters.Append(p_oCmd.CreateParameter("BENEF_NAME", ADODB.DataTypeEnum.adWChar, ADODB.ParameterDirectionEnum.adParamInput, 35, p_oHashValue("BENEF_NAME").ToString()))
                    p_oCmd.Parameters.Append(p_oCmd.CreateParameter("VPNAME", ADODB.DataTypeEnum.adWChar, ADODB.ParameterDirectionEnum.adParamInput, 128, Me.Entity_Name))

                    orstTmp = p_oCmd.Execute()

                    ostrsql.Remove(0, ostrsql.Length)
                    p_oCmd.Parameters.Delete("BENEF_NAME")
                    p_oCmd.Parameters.Delete("VPNAME")


                    ' When no payee is stored (EOF), no account row is written and RecordBenef
                    ' receives the incoming values unchanged.
                    If Not orstTmp.EOF Then
                        'Ajout du rib en update
                        If String.Compare(orstTmp.Fields("BENEF_RIB").Value.ToString, p_oHashValue("BENEF_RIB").ToString) <> 0 Then
                            bIsUpdate = False
                            OldRIB = p_oHashValue("BENEF_RIB").ToString
                            'ajout de la banque
                            ostrsql.Append("INSERT INTO DTSPAYBENEFCPTE (BENEF_NAME,VPNAME,BENEF_RIB,BENEF_BANK_NAME,BENEF_BANK_COUNTRY,BENEF_BANK_BIC,BENEF_RIB_TYPE,BENEF_IBAN_COUNTRY)")

                            ' The INSERT text is built from the incoming values before the hash is
                            ' overwritten below, so it saves the new RIB as an extra account of
                            ' the payee. Building it after the overwrite would save the stored
                            ' main RIB instead. Convert.ToString turns a missing key into an empty
                            ' string, whereas ToString on a missing key throws.
                            ostrsql.Append(" VALUES ('")
                            ostrsql.Append(p_oHashValue("BENEF_NAME").ToString().Replace("'", "''"))
                            ostrsql.Append("',")
                            ostrsql.Append("'")
                            ostrsql.Append(If(Me.Entity_Name, "").Replace("'", "''"))
                            ostrsql.Append("',")
                            ostrsql.Append("'")
                            ostrsql.Append(Convert.ToString(p_oHashValue("BENEF_RIB")).Replace("'", "''"))
                            ostrsql.Append("',")
                            ostrsql.Append("'")
                            ostrsql.Append(p_oHashValue("BENEF_BANK_NAME").ToString().Replace("'", "''"))
                            ostrsql.Append("',")
                            ostrsql.Append("'")
                            ostrsql.Append(Convert.ToString(p_oHashValue("BENEF_BANK_COUNTRY")).Replace("'", "''"))
                            ostrsql.Append("',")
                            ostrsql.Append("'")
                            ostrsql.Append(Convert.ToString(p_oHashValue("BENEF_BIC_CODE")).Replace("'", "''"))
                            ostrsql.Append("',")

                            ' The RIB type label is stored as a code: Local gives 0, IBAN 1 and
                            ' BBAN 2. Any other label, including an empty one, gives NULL.
                            ' BENEF_BANK_COUNTRY fills the value before this one and is written
                            ' again next as BENEF_IBAN_COUNTRY.
                            Select Case p_oHashValue("BENEF_RIB_TYPE").ToString
                                Case "Local"
                                    ostrsql.Append("0,")
                                Case "IBAN"
                                    ostrsql.Append("1,")
                                Case "BBAN"
                                    ostrsql.Append("2,")
                                Case Else
                                    ostrsql.Append("NULL,")

                            End Select

                            ostrsql.Append("'")
                            ostrsql.Append(Convert.ToString(p_oHashValue("BENEF_BANK_COUNTRY")).Replace("'", "''"))
                            ostrsql.Append("')")

                            ' From here the hash holds the stored row's values, with NULL read as
                            ' an empty string. RecordBenef therefore keeps the stored main account
                            ' instead of replacing it with the incoming one.
                            p_oHashValue("BENEF_RIB") = If(orstTmp.Fields("BENEF_RIB").Value Is DBNull.Value, "", orstTmp.Fields("BENEF_RIB").Value.ToString())
                            p_oHashValue("BENEF_BANK_NAME") = If(orstTmp.Fields("BENEF_BANK_NAME").Value Is DBNull.Value, "", orstTmp.Fields("BENEF_BANK_NAME").Value.ToString())

                            p_oHashValue("BENEF_RIB_TYPE") = If(orstTmp.Fields("BENEF_RIB_TYPE").Value Is DBNull.Value, "", orstTmp.Fields("BENEF_RIB_TYPE").Value.ToString())

                            ' The stored numeric type is turned back into the input label, so 1
                            ' becomes IBAN. Any other stored value, including an empty one, is
                            ' kept as it is.
                            Select Case p_oHashValue("BENEF_RIB_TYPE").ToString
                                Case "0"
                                    p_oHashValue("BENEF_RIB_TYPE") = "Local"
                                Case "1"
                                    p_oHashValue("BENEF_RIB_TYPE") = "IBAN"
                                Case "2"
                                    p_oHashValue("BENEF_RIB_TYPE") = "BBAN"
                            End Select

                            p_oHashValue("BENEF_BANK_ADDRESS") = If(orstTmp.Fields("BENEF_BANK_ADDRESS").Value Is DBNull.Value, "", orstTmp.Fields("BENEF_BANK_ADDRESS").Value.ToString())

                            p_oHashValue("BENEF_BANK_COUNTRY") = If(orstTmp.Fields("BENEF_BANK_COUNTRY").Value Is DBNull.Value, "", orstTmp.Fields("BENEF_BANK_COUNTRY").Value.ToString())

                            p_oHashValue("BENEF_BANK_TOWN") = If(orstTmp.Fields("BENEF_BANK_TOWN").Value Is DBNull.Value, "", orstTmp.Fields("BENEF_BANK_TOWN").Value.ToString())
                            p_oHashValue("BANK_CODE_PROV") = If(orstTmp.Fields("BANK_CODE_PROV").Value Is DBNull.Value, "", orstTmp.Fields("BANK_CODE_PROV").Value.ToString())
                            p_oHashValue("BANK_STATE") = If(orstTmp.Fields("BANK_STATE").Value Is DBNull.Value, "", orstTmp.Fields("BANK_STATE").Value.ToString())
                            p_oHashValue("BENEF_BIC_CODE") = If(orstTmp.Fields("BENEF_BIC_CODE").Value Is DBNull.Value, "", orstTmp.Fields("BENEF_BIC_CODE").Value.ToString())
                            p_oHashValue("BENEF_BIC_CODE1") = If(orstTmp.Fields("BENEF_BIC_CODE1").Value Is DBNull.Value, "", orstTmp.Fields("BENEF_BIC_CODE1").Value.ToString())

                            ' IBAN_KEY is recomputed for the restored account. It uses
                            ' BENEF_BIC_CODE1 when that is set and BENEF_BIC_CODE otherwise.
                            If Not String.IsNullOrEmpty(p_oHashValue("BENEF_BIC_CODE1").ToString()) Then
                                p_oHashValue("IBAN_KEY") = GetIBANKeyAccount(p_oHashValue("BENEF_RIB").ToString(), p_oHashValue("BENEF_BANK_COUNTRY").ToString(), p_oHashValue("BENEF_BIC_CODE1").ToString())
                            Else
                                p_oHashValue("IBAN_KEY") = GetIBANKeyAccount(p_oHashValue("BENEF_RIB").ToString(), p_oHashValue("BENEF_BANK_COUNTRY").ToString(), p_oHashValue("BENEF_BIC_CODE").ToString())
                            End If

                        End If

                    End If

                    orstTmp.Close()
                    orstTmp = Nothing

                    ' The delete runs before the insert, so an existing account row with the same
                    ' name, entity and RIB is replaced rather than duplicated. Both statements run
                    ' before RecordBenef.
                    If Not bIsUpdate Then
                        p_oCmd.CommandText = "DELETE FROM DTSPAYBENEFCPTE WHERE BENEF_NAME = '" + p_oHashValue("BENEF_NAME").ToString().Replace("'", "''") + "' AND VPNAME = '" + If(Entity_Name, "").Replace("'", "''") + "' AND BENEF_RIB = '" + OldRIB.Replace("'", "''") + "'"

                        p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

                        p_oCmd.CommandText = ostrsql.ToString()

                        p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

                        ostrsql.Remove(0, ostrsql.Length)
                    End If


                    'ReRead updated values from DTSPAYBENEF table.
                    'Otherwise, a resulting RIB in case of type RIB for non IBAN, BBAN countries,
                    'LOCAL RIBs will not be set to values "0", "1" or "2" which are correct
                    'retrieved from DTSPAYBENEF
                    RecordBenef(p_oCmd, Nothing, bSuccess, 0, 0, p_oHashValue, p_oHashType, iMode, iNbOfCrea, 0, 0, 0)
                End If

            ElseIf String.Compare(p_strTypeRef, "SUFFIXPAYOR") = 0 OrElse String.Compare(p_strTypeRef, "SUFFIXORDERING") = 0 Then

                ' Suffix rows are written only when both SUFFIX_TYPE and SUFFIX_NAME are
                ' non-empty; otherwise the call ends without a query.
                If (Not String.IsNullOrEmpty(p_oHashValue("SUFFIX_TYPE").ToString()) AndAlso (Not String.IsNullOrEmpty(p_oHashValue("SUFFIX_NAME").ToString()))) Then

                    ostrsql.Append("SELECT COUNT(*) AS CNT FROM DTSPAYSUFFIXE where VPNAME = ?")
                    ostrsql.Append(" and CODEAGENCE = ?")
                    ostrsql.Append(" and ENTITE = ?")
                    ostrsql.Append(" and BANQUE = ?")
                    ostrsql.Append(" and IDCAT = ")
                    ' IDCAT is placed into the text as a number parsed with Long.Parse, not as a
                    ' parameter, so a non-numeric value throws and ends in the [2033] error.
                    ostrsql.Append(Long.Parse(p_oHashValue("IDCAT").ToString()))
                    ostrsql.Append(" and TYPETRANS = ?")


                    p_oCmd.CommandText = ostrsql.ToString()

                    p_oCmd.Parameters.Append(p_oCmd.CreateParameter("VPNAME", ADODB.DataTypeEnum.adWChar, ADODB.ParameterDirectionEnum.adParamInput, 128, p_oHashValue("VPNAME").ToString()))
                    p_oCmd.Parameters.Append(p_oCmd.CreateParameter("CODEAGENCE", ADODB.DataTypeEnum.adWChar, ADODB.ParameterDirectionEnum.adParamInput, 20, p_oHashValue("CODEAGENCE").ToString()))
                    p_oCmd.Parameters.Append(p_oCmd.CreateParameter("ENTITE", ADODB.DataTypeEnum.adWChar, ADODB.ParameterDirectionEnum.adParamInput, 128, p_oHashValue("ENTITE").ToString()))
                    p_oCmd.Parameters.Append(p_oCmd.CreateParameter("BANQUE", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 128, p_oHashValue("BANQUE").ToString()))
                    ' TYPETRANS is parsed as a Short, so non-numeric text or a value outside
                    ' -32768 to 32767 throws. It is the fifth parameter appended, hence index 4,
                    ' and it is given precision 5 and scale 0 as a whole number.
                    p_oCmd.Parameters.Append(p_oCmd.CreateParameter("TYPETRANS", ADODB.DataTypeEnum.adNumeric, ADODB.ParameterDirectionEnum.adParamInput, 0, Short.Parse(p_oHashValue("TYPETRANS").ToString())))
                    p_oCmd.Parameters(4).NumericScale = 0
                    p_oCmd.Parameters(4).Precision = 5

                    orstTmp = p_oCmd.Execute()

                    ostrsql.Remove(0, ostrsql.Length)

                    ' All five parameters are removed so the UPDATE below can append them again in
                    ' placeholder order, and so the INSERT runs with none.
                    p_oCmd.Parameters.Delete("VPNAME")
                    p_oCmd.Parameters.Delete("CODEAGENCE")
                    p_oCmd.Parameters.Delete("ENTITE")
                    p_oCmd.Parameters.Delete("BANQUE")
                    p_oCmd.Parameters.Delete("TYPETRANS")

                    If CInt(orstTmp.Fields("CNT").Value) > 0 Then strAction = "UPDATE"

                    orstTmp.Close()
                    orstTmp = Nothing


                    ' The five key columns are passed to m_CreateSqlRequest; IDCAT is not among
                    ' them.
                    m_CreateSqlRequest(p_oHashValue, p_oHashType, strFields, strValues, strAction, ",VPNAME,CODEAGENCE,ENTITE,BANQUE,TYPETRANS,")

                    If String.Compare(strAction, "UPDATE") = 0 Then

                        If Not String.IsNullOrWhiteSpace(strFields.ToString()) Then

                            ' Unlike the other UPDATEs, this one filters through placeholders. Its
                            ' parameters are therefore bound after the text is set, in the order
                            ' VPNAME, CODEAGENCE, ENTITE, BANQUE, TYPETRANS, and removed after it
                            ' runs so the command is left with none.
                            ostrsql.Append(" UPDATE DTSPAYSUFFIXE Set ")
                            ostrsql.Append(strFields.ToString())
                            ostrsql.Append(" where VPNAME = ?")
                            ostrsql.Append(" and CODEAGENCE = ?")
                            ostrsql.Append(" and ENTITE = ?")
                            ostrsql.Append(" and BANQUE = ?")
                            ostrsql.Append(" and IDCAT = ")
                            ostrsql.Append(Long.Parse(p_oHashValue("IDCAT").ToString()))
                            ostrsql.Append(" and TYPETRANS = ?")

                            p_oCmd.CommandText = ostrsql.ToString()

                            p_oCmd.Parameters.Append(p_oCmd.CreateParameter("VPNAME", ADODB.DataTypeEnum.adWChar, ADODB.ParameterDirectionEnum.adParamInput, 128, p_oHashValue("VPNAME").ToString()))
                            p_oCmd.Parameters.Append(p_oCmd.CreateParameter("CODEAGENCE", ADODB.DataTypeEnum.adWChar, ADODB.ParameterDirectionEnum.adParamInput, 20, p_oHashValue("CODEAGENCE").ToString()))
                            p_oCmd.Parameters.Append(p_oCmd.CreateParameter("ENTITE", ADODB.DataTypeEnum.adWChar, ADODB.ParameterDirectionEnum.adParamInput, 128, p_oHashValue("ENTITE").ToString()))
                            p_oCmd.Parameters.Append(p_oCmd.CreateParameter("BANQUE", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 128, p_oHashValue("BANQUE").ToString()))
                            p_oCmd.Parameters.Append(p_oCmd.CreateParameter("TYPETRANS", ADODB.DataTypeEnum.adNumeric, ADODB.ParameterDirectionEnum.adParamInput, 0, Short.Parse(p_oHashValue("TYPETRANS").ToString())))
                            p_oCmd.Parameters(4).NumericScale = 0
                            p_oCmd.Parameters(4).Precision = 5

                            p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

                            p_oCmd.Parameters.Delete("VPNAME")
                            p_oCmd.Parameters.Delete("CODEAGENCE")
                            p_oCmd.Parameters.Delete("ENTITE")
                            p_oCmd.Parameters.Delete("BANQUE")
                            p_oCmd.Parameters.Delete("TYPETRANS")
                        End If

                    Else

                        ostrsql.Append(" INSERT INTO DTSPAYSUFFIXE (")
                        ostrsql.Append(strFields.ToString())
                        ostrsql.Append(") VALUES (")
                        ostrsql.Append(strValues)
                        ostrsql.Append(")")

                        p_oCmd.CommandText = ostrsql.ToString()

                        p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

                    End If

                End If

            End If

        Catch ex As Exception

            ' A query that fails between Execute and Close leaves the recordset open, so it is
            ' handed to FreeDbContext before the error is raised.
            Call FreeDbContext(orstTmp, Nothing, Nothing, 0)
            ' WriteStackTrace is a member flag. Only the first failure adds the stack trace,
            ' wrapped in <!-- -->, to the message. After that, failures report only [2033] and the
            ' message.
            If Not WriteStackTrace Then
                WriteStackTrace = True
                Call RaiseComException("[2033]" + ex.Message + "<!--" + ex.StackTrace + "-->")
            Else
                Call RaiseComException("[2033]" + ex.Message)
            End If

        Finally
            ostrsql = Nothing
        End Try
    End Sub

End Class
