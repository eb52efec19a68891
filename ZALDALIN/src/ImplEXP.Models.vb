' Stores and reads export models for the current entity: a header row in PATTERNEXP and one
' PATTERNEXPELMNT row per selected field, keyed by PID. It also turns a model and a filter into
' SQL fragments for a later export query. ImplCreateModel and ImplUpdateModel each open their own
' connection and transaction, then pass the same Command to UpdateDefaultModelFlag so the flag
' change is committed or released with the element rows. m_GetExpField builds a field list, an XML
' column descriptor and a field-to-XMLID table, and adds to the m_intCol and m_blnHaveColFact
' members. m_GetFilterConstraint appends filter clauses to a builder owned by the caller. Every
' query is limited to ENTITY_NAME, and numbers and text are passed through SqlNumber and
' SqlLiteral before being concatenated into SQL.
Imports DTSCOMMONPAY
Imports System.Net.Mail
Imports System.Text
Imports System.Globalization
Imports SevenZip
Imports ADODB
Partial Public Class ImplEXP : Inherits BASE

#Region "Modele export"

#Region "Method Private"

    ''' <summary>
    ''' Valeur numérique contrôlée pour la requête
    ''' </summary>
    ''' <param name="p_strValue">Valeur à contrôler</param>
    Private Shared Function SqlNumber(ByVal p_strValue As String) As String
        ' Parses with NumberStyles.Integer, which allows surrounding spaces and a leading sign,
        ' then prints the Long back in invariant form, so " 42 " gives "42" and "-3" gives "-3".
        ' Input such as "1.5", "abc", an empty string or Nothing throws. The caller's Catch block
        ' then raises its own bracketed error code.
        Return Long.Parse(p_strValue, NumberStyles.Integer, CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Valeur texte échappée pour la requête
    ''' </summary>
    ''' <param name="p_strValue">Valeur à échapper</param>
    Private Shared Function SqlLiteral(ByVal p_strValue As String) As String
        ' Nothing is returned as is, and StringBuilder.Append adds nothing for a null string, so a
        ' missing value ends up as an empty quoted literal.
        If p_strValue Is Nothing Then
            Return Nothing
        End If
        ' Doubles each single quote so the value stays inside the quoted literal, e.g. O'Neil
        ' becomes O''Neil.
        Return p_strValue.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Mise à jour du flag modèle par défaut
    ''' </summary>
    ''' <param name="p_oCmd">Command object</param>
    ''' <param name="p_strPID">Identifiant du modèle</param>
    ''' <param name="p_strTransType">Type du virement</param>
    ''' <param name="p_strDefaultModel">Flag indiquant si c'est le modèle par défaut pour le type de virement </param>
    ''' <remarks>Le 12/08/2010 : Ajout bloc gestion d'erreur pour conserver le stack trace</remarks>
    Private Sub UpdateDefaultModelFlag(ByRef p_oCmd As Command, ByVal p_strPID As String, ByVal p_strTransType As String, ByVal p_strDefaultModel As String)
        Dim strSql As New StringBuilder("", 512)
        Try
            ' The comparison is case-sensitive and exact, so "yes" or "Yes" takes the Else branch
            ' and clears the flag.
            If String.Compare(p_strDefaultModel, "YES") = 0 Then

                ' Clears the default flag on every model of this entity with the same transfer
                ' type before setting it on this model. Doing it in this order leaves at most this
                ' one model flagged for that type. Reversing the two statements would clear the
                ' flag that was just set.
                strSql.Append("UPDATE PATTERNEXP SET DEFAULTPATTERN = 0 WHERE VPNAME = '")
                strSql.Append(SqlLiteral(ENTITY_NAME))
                strSql.Append("' AND TYPETRANS = ")
                strSql.Append(SqlNumber(p_strTransType))
                p_oCmd.CommandText = strSql.ToString()
                p_oCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)

                ' Empties the builder so that the second statement does not carry text from the
                ' first.
                strSql.Remove(0, strSql.Length)
                strSql.Append("UPDATE PATTERNEXP SET DEFAULTPATTERN = 1 WHERE PID = ")
                strSql.Append(SqlNumber(p_strPID))
                strSql.Append(" AND VPNAME = '")
                strSql.Append(SqlLiteral(ENTITY_NAME))
                strSql.Append("'")

                p_oCmd.CommandText = strSql.ToString()
                p_oCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)
            Else
                ' A model that is not the default only loses its own flag; other models of the
                ' same type are left untouched.
                strSql.Append("UPDATE PATTERNEXP SET DEFAULTPATTERN = 0 where PID = ")
                strSql.Append(SqlNumber(p_strPID))
                strSql.Append(" AND VPNAME = '")
                strSql.Append(SqlLiteral(ENTITY_NAME))
                strSql.Append("'")
                p_oCmd.CommandText = strSql.ToString()
                p_oCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)
            End If
        Catch ex As Exception
            ' Only while WriteStackTrace is False does the raised message also carry the stack
            ' trace inside an HTML comment marker. The flag is then set, so later errors send only
            ' the [9013] code and the message.
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[9013]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[9013]" & ex.Message)
            End If
        Finally
            strSql = Nothing
        End Try
    End Sub

    ''' <param name="p_strFilterId">Identifiant du filtre</param>
    ''' <param name="p_strConstraint">Clause WHERE paramétrée par le filtre </param>
    ''' <param name="p_oCmd">Object connection </param>
    Private Sub m_GetFilterConstraint(ByVal p_strFilterId As String, ByRef p_strConstraint As StringBuilder, ByRef p_oCmd As Command)
        ' Each matching filter element adds " AND <clause>" to p_strConstraint. If the last
        ' element read has TYPE 2 or 3, the whole builder is then wrapped in an IDTRSVIR subquery.
        Dim strSql As New StringBuilder("", 512)
        Dim strTempConstraint As New StringBuilder("", 512)
        Dim rs As Recordset = Nothing
        Dim intElemType As Integer
        Try
            If Not String.IsNullOrEmpty(p_strFilterId) Then
                ' Only element TYPEs 1, 2, 3, 20, 500 and 501 are read. The VPNAME test keeps
                ' another entity's filter from being applied.
                strSql.Append("SELECT SELECTION,NATURE,TYPE FROM FILTERPAY,ELEMENTPAY WHERE FILTERPAY.IDFILTER = ELEMENTPAY.IDFILTER AND ELEMENTPAY.IDFILTER = ")
                strSql.Append(SqlNumber(p_strFilterId))
                strSql.Append(" AND TYPE IN (1,2,3,20,500,501) AND VPNAME = '")
                strSql.Append(SqlLiteral(ENTITY_NAME))
                strSql.Append("'")

                p_oCmd.CommandText = strSql.ToString()
                rs = p_oCmd.Execute()

                While Not rs.EOF
                    ' This is overwritten on every row, so after the loop it holds the TYPE of the
                    ' last row read. With no filter id it stays 0 and no wrapping happens.
                    intElemType = rs.Fields.Item("TYPE").Value
                    'On n'ajoute pas la clause vir_type in (0) pour le cas de l'export detail vir
                    If Not (CInt(rs.Fields.Item("NATURE").Value) = 41 And String.Compare(rs.Fields.Item("SELECTION").Value.ToString(), "VIR_TYPE in (0)") = 0) Then
                        strTempConstraint.Append(rs.Fields.Item("SELECTION").Value.ToString())
                        ' AndAlso binds tighter than OrElse, so the test is NATURE 41 to 49, 410
                        ' to 416, or exactly 451. Those SELECTION texts get a "VIR." prefix; e.g.
                        ' NATURE 42 with "AMOUNT > 100" appends " AND VIR.AMOUNT > 100".
                        If (CInt(rs.Fields.Item("NATURE").Value) >= 41 AndAlso CInt(rs.Fields.Item("NATURE").Value) <= 49 OrElse _
                                (CInt(rs.Fields.Item("NATURE").Value) >= 410 AndAlso CInt(rs.Fields.Item("NATURE").Value) <= 416 OrElse _
                                        CInt(rs.Fields.Item("NATURE").Value) = 451)) Then
                            strTempConstraint.Insert(0, "VIR.")
                        End If

                        ' NATURE 31 clauses become a BENEF_NAME IN (...) subquery over the
                        ' beneficiary group tables, with the SELECTION text as that subquery's
                        ' last condition.
                        If (CInt(rs.Fields.Item("NATURE").Value) = 31) Then
                            strTempConstraint.Insert(0, " BENEF.BENEF_NAME in (SELECT GRP_BENEF_LIST.BENEF_NAME FROM GRP_BENEF_LIST,GRP_BENEF WHERE GRP_BENEF_LIST.IDGRP = GRP_BENEF.IDGRP AND ")
                            strTempConstraint.Append(" )")
                        End If

                        p_strConstraint.Append(" AND ")
                        p_strConstraint.Append(strTempConstraint.ToString())
                        ' Clears the work buffer so that the next row's clause does not start with
                        ' this one.
                        strTempConstraint.Remove(0, strTempConstraint.Length)
                    End If
                    rs.MoveNext()
                End While
                rs.Close()
                rs = Nothing
            End If

            ' The length test also counts text the caller put in the builder before this call, and
            ' that text gets wrapped as well. For TYPE 2 the result reads " AND VIR.IDTRSVIR IN (
            ' SELECT VIR.IDTRSVIR FROM <m_strVirTab> VIR WHERE VIR.VPNAME = '<entity>'  AND ...)".
            ' The earlier AND clauses thus become conditions of that inner WHERE.
            If p_strConstraint.Length > 0 Then
                If intElemType = 2 Then
                    p_strConstraint.Insert(0, " AND VIR.IDTRSVIR IN ( SELECT VIR.IDTRSVIR FROM " & m_strVirTab & " VIR WHERE VIR.VPNAME = '" & SqlLiteral(Me.ENTITY_NAME) & "' ")
                    p_strConstraint.Append(")")
                ElseIf intElemType = 3 Then
                    ' TYPE 3 uses a fixed VIR join with REMISE in place of m_strVirTab, so the
                    ' clauses can test remittance columns.
                    p_strConstraint.Insert(0, " AND VIR.IDTRSVIR IN ( SELECT VIR.IDTRSVIR FROM VIR,REMISE WHERE VIR.IDREMISE = REMISE.IDREMISE AND VIR.VPNAME = '" & SqlLiteral(Me.ENTITY_NAME) & "' ")
                    p_strConstraint.Append(")")
                End If
            End If

            strSql = Nothing
            strTempConstraint = Nothing
        Catch ex As Exception
            strSql = Nothing
            strTempConstraint = Nothing
            Dim p_oCmd2 As Command = Nothing
            Dim p_oConn As Connection = Nothing
            ' Only the local recordset is passed, with a fresh Nothing command, Nothing connection
            ' and level 0. The caller's Command and its connection are not passed in.
            FreeDbContext(rs, p_oCmd2, p_oConn, 0)
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[9002]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[9002]" & ex.Message)
            End If
        End Try
    End Sub


    ''' <summary>
    '''Récupère le champ sélectionné dans la base de donnée.
    ''' </summary>
    ''' <param name="p_strModelId">Identifiant du modèle</param>
    ''' <param name="p_strField">Liste de champ pour la requete</param>
    ''' <param name="p_HashXmlId">Liste des champs par rapport à l'id</param>
    ''' <param name="p_oCmd">Command object</param>
    Private Sub m_GetExpField(ByVal p_strModelId As String, _
                                    ByRef p_strField As StringBuilder, _
                                    ByRef p_strXmlId As StringBuilder, _
                                    ByRef p_HashXmlId As Hashtable, _
                                    ByRef p_oCmd As Command, _
                                    ByRef p_oValues As REQUESTDATA)

        ' Adds to the caller's three builders and hashtable and to the m_intCol and
        ' m_blnHaveColFact members, none of which are reset here. p_strField becomes a
        ' comma-separated SELECT list, p_strXmlId a sequence of col and colfact tags, and
        ' p_HashXmlId maps each column alias to its XMLID.
        Dim strSql As New StringBuilder("", 2048)
        Dim rs As Recordset = Nothing
        Dim intI As Integer
        Try
            ' With no model id, an empty Recordset is handed to m_FormatExpField together with
            ' p_oValues, and the loop below then reads whatever rows it supplies.
            If String.IsNullOrEmpty(p_strModelId) Then
                rs = New Recordset
                m_FormatExpField(rs, p_oValues)
            Else
                strSql.Append("SELECT FIELDNAME,XMLID FROM PATTERNEXP,PATTERNEXPELMNT WHERE PATTERNEXP.PID = PATTERNEXPELMNT.PID AND PATTERNEXP.PID = ")
                strSql.Append(SqlNumber(p_strModelId))
                strSql.Append(" AND VPNAME = '")
                strSql.Append(SqlLiteral(ENTITY_NAME))
                strSql.Append("'")

                p_oCmd.CommandText = strSql.ToString()
                rs = p_oCmd.Execute()
            End If

            Dim intJ As Integer
            Dim strField() As String
            Dim strXmlId As String

            While Not rs.EOF
                ' Blank FIELDNAME rows add nothing to the SELECT list or the XML descriptor, but
                ' they still reach the alias mapping further down.
                If Not String.IsNullOrEmpty(rs.Fields.Item("FIELDNAME").Value.ToString().Trim()) Then
                    If p_strField.Length = 0 Then
                        p_strField.Append(rs.Fields.Item("FIELDNAME").Value.ToString())
                    Else
                        p_strField.Append(" , ")
                        p_strField.Append(rs.Fields.Item("FIELDNAME").Value.ToString())
                    End If

                    ' XMLID 110, 111 or 112 expands into twelve numbered tags, <col id="1"> to
                    ' <col id="12">, each holding the same XMLID. Each such row adds 12 to
                    ' m_intCol.
                    If CInt(rs.Fields.Item("XMLID").Value) = 110 OrElse _
                        CInt(rs.Fields.Item("XMLID").Value) = 111 OrElse _
                        CInt(rs.Fields.Item("XMLID").Value) = 112 Then
                        For intI = 1 To 12
                            p_strXmlId.Append("<col id=""" & intI.ToString() & """>")
                            p_strXmlId.Append(rs.Fields.Item("XMLID").Value.ToString())
                            p_strXmlId.Append("</col>")
                            m_intCol += 1
                        Next
                    Else
                        ' And binds tighter than OrElse here, so the set is 136 to 145, 185, 231
                        ' to 233, 247 and 248. These go into colfact tags, set m_blnHaveColFact
                        ' and are not counted in m_intCol.
                        If CInt(rs.Fields.Item("XMLID").Value) >= 136 And _
                       CInt(rs.Fields.Item("XMLID").Value) <= 145 OrElse _
                       CInt(rs.Fields.Item("XMLID").Value) = 185 OrElse _
                        (((CInt(rs.Fields.Item("XMLID").Value) >= 231) And (CInt(rs.Fields.Item("XMLID").Value) <= 233))) OrElse _
                        (CInt(rs.Fields.Item("XMLID").Value) = 247) OrElse _
                        (CInt(rs.Fields.Item("XMLID").Value) = 248) Then

                            p_strXmlId.Append("<colfact>")
                            p_strXmlId.Append(rs.Fields.Item("XMLID").Value.ToString())
                            p_strXmlId.Append("</colfact>")
                            m_blnHaveColFact = True

                        Else
                            p_strXmlId.Append("<col>")
                            p_strXmlId.Append(rs.Fields.Item("XMLID").Value)
                            p_strXmlId.Append("</col>")
                            m_intCol += 1
                        End If

                    End If
                End If

                Dim strFieldId As String

                If CInt(rs.Fields.Item("XMLID").Value) = 110 OrElse _
                        CInt(rs.Fields.Item("XMLID").Value) = 111 OrElse _
                        CInt(rs.Fields.Item("XMLID").Value) = 112 Then
                    ' The FIELDNAME of a 110 to 112 row holds several expressions separated by
                    ' commas. Each one is mapped to the same XMLID.
                    strField = rs.Fields.Item("FIELDNAME").Value.ToString().Split(Chr(44))
                    For intJ = 0 To strField.GetLength(0) - 1
                        If strField(intJ).ToString().Contains(" AS ") Then
                            ' With " AS " the key is the text after the last space. Otherwise it
                            ' is the text after the first dot, or the whole piece when there is no
                            ' dot, because IndexOf returns -1. E.g. "VIR.M1 AS JAN, VIR.M2" gives
                            ' the keys JAN and M2.
                            strFieldId = strField(intJ).Substring(strField(intJ).LastIndexOf(Chr(32)) + 1)
                        Else
                            strFieldId = strField(intJ).Substring(strField(intJ).IndexOf(Chr(46)) + 1)
                        End If

                        ' The first row to claim a key keeps it; later duplicates are ignored
                        ' instead of making Hashtable.Add throw.
                        If Not p_HashXmlId.ContainsKey(strFieldId) Then
                            p_HashXmlId.Add(strFieldId, rs.Fields.Item("XMLID").Value.ToString())
                        End If
                    Next
                Else
                    If rs.Fields.Item("FIELDNAME").Value.ToString().Contains(" AS ") Then
                        strFieldId = rs.Fields.Item("FIELDNAME").Value.ToString().Substring(rs.Fields.Item("FIELDNAME").Value.ToString().LastIndexOf(Chr(32)) + 1)

                    ElseIf rs.Fields.Item("FIELDNAME").Value.ToString().Contains(".") Then
                        strFieldId = rs.Fields.Item("FIELDNAME").Value.ToString().Substring(rs.Fields.Item("FIELDNAME").Value.ToString().IndexOf(Chr(46)) + 1)
                    Else
                        ' A name with neither an alias nor a dot is used trimmed as its own key.
                        ' Empty keys are skipped below.
                        strFieldId = rs.Fields.Item("FIELDNAME").Value.ToString().Trim()
                    End If

                    If Not p_HashXmlId.ContainsKey(strFieldId) AndAlso String.IsNullOrEmpty(strFieldId) = False Then
                        p_HashXmlId.Add(strFieldId, rs.Fields.Item("XMLID").Value.ToString())
                    End If
                End If

                rs.MoveNext()
            End While

            rs.Close()
            rs = Nothing
            strSql = Nothing
        Catch ex As Exception
            strSql = Nothing
            Dim p_oCmd2 As Command = Nothing
            Dim p_oConn As Connection = Nothing
            FreeDbContext(rs, p_oCmd2, p_oConn, 0)
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[9010]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[9010]" & ex.Message)
            End If
        End Try
    End Sub

#End Region

#Region "Method Public"
    ''' <summary>
    ''' Créer un nouveau modèle de flux
    ''' </summary>
    ''' <param name="p_strModelName">Nom du modèle</param>
    ''' <param name="p_strDataType">Type de la donnée emetteur ou debiteur</param>
    ''' <param name="p_strTransType">Type de virement </param>
    ''' <param name="p_strListSelected">Liste des champs selectionnés</param>
    ''' <param name="p_strDefaultModel">Le modèle est-il le modèle par défaut</param>
    ''' <returns>0=OK 1=Erreur paramètre 2=Modèle existe déjà </returns>
    Public Function ImplCreateModel(ByVal p_strModelName As String, _
                                    ByVal p_strDataType As String, _
                                    ByVal p_strTransType As String, _
                                    ByVal p_strListSelected As String, _
                                    ByVal p_strDefaultModel As String) As Integer

        ' Returns 0 when the model was stored, 1 when any of the four required arguments is empty,
        ' and 2 when the label is not unique for this data type and entity. Other failures are
        ' raised as error 9011.
        Dim strSql As New StringBuilder("", 512)
        Dim p_oRs As Recordset = Nothing
        Dim p_oConn As New Connection
        Dim p_oCmd As New Command
        Dim dtCreation As New DateTime
        Dim strDateCreation As String
        Dim strId As String
        Dim strRnd As String = Nothing
        Dim p_oRandom As New Random
        Dim intInd As Integer
        Dim p_oHashField As New Hashtable(200)
        Dim strListId() As String
        Dim intTransId As Integer

        ImplCreateModel = 0
        intTransId = 0
        Try

            If Not String.IsNullOrEmpty(p_strModelName) AndAlso _
                Not String.IsNullOrEmpty(p_strDataType) AndAlso _
                    Not String.IsNullOrEmpty(p_strTransType) AndAlso _
                        Not String.IsNullOrEmpty(p_strListSelected) Then
                InitCommand(p_oCmd, True)

                ' A client-side cursor is chosen before Open. All later statements run on this
                ' connection through p_oCmd inside one transaction.
                p_oConn.CursorLocation = CursorLocationEnum.adUseClient
                p_oConn.Open(DSN_FI)
                Me.InitConnection(p_oConn)

                ' BeginTrans returns the nesting level. It is kept so that the Catch block can
                ' pass it to FreeDbContext along with the open objects.
                intTransId = p_oConn.BeginTrans()
                p_oCmd.ActiveConnection = p_oConn


                'INSERTION DE L'ENTETE DE L'INTERFACE
                dtCreation = DateTime.Now
                ' The escaped format produces an ODBC timestamp literal of the form {ts
                ' 'yyyy-MM-dd HH:mm:ss'}. It is inserted unquoted and reused unchanged in the PID
                ' lookup.
                strDateCreation = dtCreation.ToString("{\t\s \'yyyy-MM-dd HH:mm:ss\'}")

                ' The And Integer.MaxValue mask clears the sign bit so that Random.Next gets a
                ' non-negative bound; a masked value of 0 yields 0. The timestamp plus this number
                ' is what identifies the new row later.
                strRnd = CStr(p_oRandom.Next(p_oRandom.GetHashCode And Integer.MaxValue))

                strSql.Append("insert into PATTERNEXP (VUNAME,LABEL,TYPETRANS,TYPEDATA,VPNAME,DATE_TIME_CREAT,RANDOM) VALUES ('")
                strSql.Append(SqlLiteral(Me.USER_NAME))
                strSql.Append("',N'")
                ' The label is trimmed and written as an N'' Unicode literal. The duplicate check
                ' uses the same trimmed text.
                strSql.Append(p_strModelName.Replace("'", "''").Trim())
                strSql.Append("',")
                strSql.Append(SqlNumber(p_strTransType))
                strSql.Append(",")
                strSql.Append(SqlNumber(p_strDataType))
                strSql.Append(",'")
                strSql.Append(SqlLiteral(ENTITY_NAME))
                strSql.Append("',")
                strSql.Append(strDateCreation)
                strSql.Append(",")
                strSql.Append(strRnd)
                strSql.Append(")")
                p_oCmd.CommandText = strSql.ToString()
                p_oCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)

                strSql.Remove(0, strSql.Length)
                ' This runs after the insert, so a unique label counts exactly 1. Any other count
                ' means another model of this entity and data type already has the label. The
                ' context is then released with the transaction level, and 2 is returned without
                ' committing.
                strSql.Append("SELECT COUNT(*) AS NUM FROM PATTERNEXP WHERE {fn rtrim(LABEL)} = N'")
                strSql.Append(p_strModelName.Replace("'", "''").Trim())
                strSql.Append("' AND TYPEDATA = ")
                strSql.Append(SqlNumber(p_strDataType))
                strSql.Append(" AND VPNAME = '")
                strSql.Append(SqlLiteral(ENTITY_NAME))
                strSql.Append("'")

                p_oCmd.CommandText = strSql.ToString()
                p_oRs = p_oCmd.Execute()

                strSql.Remove(0, strSql.Length)
                If CInt(p_oRs.Fields.Item("NUM").Value) <> 1 Then
                    FreeDbContext(p_oRs, p_oCmd, p_oConn, intTransId)
                    ImplCreateModel = 2 'Modèle existe déjà
                    Exit Function
                Else
                    p_oRs.Close()
                    p_oRs = Nothing

                    ' The new PID is found again by entity, creation timestamp and random number
                    ' rather than by label. If nothing matches, strId stays empty and the default
                    ' flag is left alone.
                    strSql.Append("select PID AS ID from PATTERNEXP WHERE VPNAME = '")
                    strSql.Append(SqlLiteral(ENTITY_NAME))
                    strSql.Append("' AND DATE_TIME_CREAT = ")
                    strSql.Append(strDateCreation)
                    strSql.Append(" AND RANDOM = ")
                    strSql.Append(strRnd)
                    p_oCmd.CommandText = strSql.ToString
                    p_oRs = p_oCmd.Execute()

                    strSql.Remove(0, strSql.Length)
                    If Not p_oRs.EOF Then
                        strId = p_oRs.Fields.Item("ID").Value.ToString
                    Else
                        strId = ""
                    End If
                    p_oRs.Close()
                    p_oRs = Nothing

                    If Not String.IsNullOrEmpty(strId) Then
                        Call UpdateDefaultModelFlag(p_oCmd, strId, p_strTransType, p_strDefaultModel)
                    End If


                    ' Fills the hashtable with field expressions keyed by element id for this
                    ' transfer type. The inserts below take FIELDNAME from it.
                    m_InitField(p_oHashField, p_strTransType)

                    'INSERTION DES ELEMENTS DE L'INTERFACE
                    strListId = p_strListSelected.Split(Chr(58))
                    For intInd = 0 To strListId.GetLength(0) - 1
                        strSql.Append("insert into PATTERNEXPELMNT (PID,XMLID,FIELDNAME) values (")
                        strSql.Append(strId)
                        strSql.Append(",")
                        strSql.Append(SqlNumber(strListId(intInd)))
                        strSql.Append(",'")
                        strSql.Append(p_oHashField.Item(strListId(intInd)).ToString().Replace("'", "''"))
                        strSql.Append("')")
                        p_oCmd.CommandText = strSql.ToString()
                        p_oCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)
                        strSql.Remove(0, strSql.Length)
                    Next
                End If

                ' Header, default flag and elements are all committed together here, only after
                ' every element insert has succeeded.
                p_oConn.CommitTrans()
                p_oCmd = Nothing
                p_oConn.Close()
                p_oConn = Nothing
            Else
                'Erreur paramètre
                ImplCreateModel = 1
            End If
        Catch ex As Exception
            ' The transaction level is passed along with the recordset, command and connection so
            ' that they are handed to FreeDbContext together.
            FreeDbContext(p_oRs, p_oCmd, p_oConn, intTransId)
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[9011]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[9011]" & ex.Message)
            End If
        Finally
            strSql = Nothing
            p_oRandom = Nothing
            dtCreation = DateTime.MinValue
            p_oHashField = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Mise à jour d'un modèle de flux
    ''' </summary>
    ''' <param name="p_strId">Identifiant du modèle</param>
    ''' <param name="p_strListSelected">Liste des champs à sauvegarder</param>
    ''' <param name="p_strDefaultModel">Le modèle est-il le modèle par défaut ou pas</param>
    Public Sub ImplUpdateModel(ByVal p_strId As String, _
                               ByVal p_strListSelected As String, _
                               ByVal p_strDefaultModel As String)

        ' Replaces the element list of an existing model inside one transaction: delete the old
        ' elements, read the transfer type, reset the default flag, then insert the new list.
        ' Failures are raised as error 9012, or 9013 from the flag update.
        Dim strSql As New StringBuilder("", 512)
        Dim p_oRs As Recordset = Nothing
        Dim p_oConn As New Connection
        Dim p_oCmd As New Command
        Dim p_oHashField As New Hashtable(200)
        Dim intInd As Integer
        Dim strListId() As String
        Dim strTransType As String
        Dim intTransId As Integer

        intTransId = 0
        Try
            strTransType = ""
            InitCommand(p_oCmd, True)

            p_oConn.CursorLocation = CursorLocationEnum.adUseClient
            p_oConn.Open(DSN_FI)
            Me.InitConnection(p_oConn)

            intTransId = p_oConn.BeginTrans()
            p_oCmd.ActiveConnection = p_oConn

            ' The subquery limits the delete to a PID owned by the current entity, so another
            ' entity's model id removes nothing.
            strSql.Append("DELETE FROM PATTERNEXPELMNT WHERE PID in (SELECT PID FROM PATTERNEXP WHERE PID = ")
            strSql.Append(SqlNumber(p_strId))
            strSql.Append(" AND VPNAME = '")
            strSql.Append(SqlLiteral(ENTITY_NAME))
            strSql.Append("')")
            p_oCmd.CommandText = strSql.ToString()
            p_oCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)
            strSql.Remove(0, strSql.Length)


            'RECUPERE LE TYPE DE VIREMENT
            strSql.Append("SELECT TYPETRANS FROM PATTERNEXP WHERE PID = ")
            strSql.Append(SqlNumber(p_strId))
            strSql.Append(" AND VPNAME = '")
            strSql.Append(SqlLiteral(ENTITY_NAME))
            strSql.Append("'")
            p_oCmd.CommandText = strSql.ToString()
            p_oRs = p_oCmd.Execute()
            strSql.Remove(0, strSql.Length)

            ' With no matching model, the transfer type stays empty. A "YES" default flag then
            ' fails in SqlNumber inside UpdateDefaultModelFlag.
            If Not p_oRs.EOF Then
                strTransType = p_oRs.Fields.Item("TYPETRANS").Value.ToString()
            End If
            p_oRs.Close()
            p_oRs = Nothing


            'MISE à JOUR DU FLAG DEFAULTMODEL
            Call UpdateDefaultModelFlag(p_oCmd, p_strId, strTransType, p_strDefaultModel)


            'INITIALISE LE DICTIONNAIRE DES CHAMPS
            m_InitField(p_oHashField, strTransType)


            'CREE LA LISTE DES CHAMPS DANS PATTERNEXPELMNT
            strListId = p_strListSelected.Split(Chr(58))
            ' The ids follow the same colon-separated format as in ImplCreateModel. Each must
            ' parse as a number and exist in the hashtable built from the stored transfer type.
            For intInd = 0 To strListId.GetLength(0) - 1

                strSql.Append("insert into PATTERNEXPELMNT (PID,XMLID,FIELDNAME) values (")
                strSql.Append(SqlNumber(p_strId))
                strSql.Append(",")
                strSql.Append(SqlNumber(strListId(intInd)))
                strSql.Append(",'")
                strSql.Append(p_oHashField.Item(strListId(intInd)).ToString().Replace("'", "''"))
                strSql.Append("')")
                p_oCmd.CommandText = strSql.ToString()
                p_oCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)

                strSql.Remove(0, strSql.Length)

            Next

            ' The delete and the new inserts become visible together at this commit.
            p_oConn.CommitTrans()
            p_oCmd = Nothing
            p_oConn.Close()
            p_oConn = Nothing
        Catch ex As Exception
            FreeDbContext(p_oRs, p_oCmd, p_oConn, intTransId)
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[9012]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[9012]" & ex.Message)
            End If
        Finally
            strSql = Nothing
            p_oHashField = Nothing
        End Try
    End Sub
#End Region
#End Region

End Class
