' Builds the export field list and writes invoice or transfer detail rows as XML. m_FormatExpField
' turns the TYPETRANS code into a flag attribute name. It loads the field configuration XML and
' calls m_UpdateRecordSet on the sections that match that type. m_UpdateRecordSet walks each
' section recursively and adds a FIELDNAME/XMLID row to an in-memory ADO recordset for each
' flagged leaf. m_GetFactVir runs the query for a transfer type and streams each result row as
' <row>/<col> elements, and m_InitSqlField splits a column list into the two lists used to build
' such queries. Failures are reported through RaiseComException with codes 9004, 9005, 9006 and
' 9009, and the shared WriteStackTrace flag controls when the stack trace is added.
Imports DTSCOMMONPAY
Imports System.Xml
Imports System.IO
Imports ADODB
Imports SEVENZIPLib
Imports System
Imports System.Text
Imports System.Text.RegularExpressions
Imports DTSSYNCDATA

Partial Public Class ImplEXP
    Inherits ZALDALIN.BASE

#Region "Methodes Privees"

#Region "Methodes Privees d'accès aux données"

    ''' <summary>
    ''' Walks every node that matches the relative path p_strNodeName under the document element. A
    ''' child whose first child is a CDATA section is a field leaf. Any other child sends the walk
    ''' one level deeper, with the path extended by that child's name, so "General" becomes
    ''' "General/Sub". A leaf becomes a row only when its attribute named by p_strTypeTrans is
    ''' "true".
    ''' </summary>
    Private Sub m_UpdateRecordSet(ByRef p_objField As Collections.Hashtable, ByRef p_objXML As XmlDocument, ByVal p_strNodeName As String, ByRef p_oRS As Recordset, ByVal p_strTypeTrans As String)
        Dim objListProp As XmlNodeList
        Dim objNode As XmlNode
        Dim objAttribute As XmlAttribute
        Dim objListAttribute As XmlAttributeCollection
        ' Holds the attribute values of the leaf being examined, keyed by lowercase attribute
        ' name. It is created once per call and its entries are overwritten, never cleared, from
        ' one leaf to the next within that call.
        Dim hsAttributes As New Collections.Hashtable(50)
        Dim i As Integer
        Try

            ' recuperation des attributs d'un nodes
            objListProp = p_objXML.DocumentElement.SelectNodes(p_strNodeName)

            ' Champs Xml
            hsAttributes.Add("id", "")
            ' Each type key that m_FormatExpField can pass is seeded with "". A leaf that lacks
            ' that attribute then reads "" at the flag test, rather than Nothing, which would
            ' throw on ToString.
            hsAttributes.Add("in", "")
            hsAttributes.Add("do", "")
            hsAttributes.Add("co", "")
            hsAttributes.Add("vt", "")
            hsAttributes.Add("ch", "")
            hsAttributes.Add("pr", "")
            hsAttributes.Add("ti", "")
            hsAttributes.Add("ticompxbe", "")
            hsAttributes.Add("op", "")
            hsAttributes.Add("mdt", "")
            hsAttributes.Add("mdtcompxbe", "")
            hsAttributes.Add("ics", "")
            hsAttributes.Add("icscompxbe", "")
            hsAttributes.Add("use", "")

            ' SelectNodes can return several nodes with the same name, and each of their children
            ' is visited in document order.
            For Each objNode In objListProp
                For i = 0 To objNode.ChildNodes.Count - 1

                    ' An element with no child nodes is not treated as a leaf. It is walked as a
                    ' deeper path instead.
                    If objNode.ChildNodes(i).HasChildNodes Then
                        ' "#cdata-section" is the DOM node name of a CDATA section, so only leaves
                        ' whose content starts with CDATA carry field attributes.
                        If String.Compare(objNode.ChildNodes(i).ChildNodes(0).Name, "#cdata-section") = 0 Then

                            objListAttribute = objNode.ChildNodes(i).Attributes
                            For Each objAttribute In objListAttribute
                                ' Names are lowercased so that "ID" or "Vt" still match the seeded
                                ' keys. Attributes outside the seeded set are simply added to the
                                ' table.
                                hsAttributes.Item(objAttribute.Name.ToLower) = objAttribute.InnerText
                            Next

                            ' The comparison is case-sensitive, so vt="True" or vt="1" does not
                            ' select the leaf.
                            If String.Compare(hsAttributes.Item(p_strTypeTrans).ToString, "true") = 0 Then
                                ' The pending row is saved by the next AddNew or by the final
                                ' Update in m_FormatExpField.
                                p_oRS.AddNew()
                                p_oRS.Fields.Item("XMLID").Value = hsAttributes.Item("id").ToString

                                ' FIELDNAME is the value stored in p_objField under the leaf's id.
                                ' It is "" when the id is absent or its value is blank after
                                ' trimming. Otherwise the untrimmed value is stored, so " Amount "
                                ' stays " Amount ".
                                If p_objField.Item(hsAttributes.Item("id").ToString) Is Nothing Then
                                    p_oRS.Fields.Item("FIELDNAME").Value = ""
                                ElseIf String.IsNullOrEmpty(p_objField.Item(hsAttributes.Item("id").ToString).ToString.Trim) Then
                                    p_oRS.Fields.Item("FIELDNAME").Value = ""
                                Else
                                    p_oRS.Fields.Item("FIELDNAME").Value = p_objField.Item(hsAttributes.Item("id").ToString).ToString
                                End If

                            End If

                            objListAttribute = Nothing

                        Else
                            ' The child's first node is not CDATA, so this is a container element
                            ' and it is searched by path one level down.
                            m_UpdateRecordSet(p_objField, p_objXML, p_strNodeName & "/" & objNode.ChildNodes(i).Name, p_oRS, p_strTypeTrans)
                        End If
                    Else
                        ' The child has no children at all, so it is searched by path one level
                        ' down.
                        m_UpdateRecordSet(p_objField, p_objXML, p_strNodeName & "/" & objNode.ChildNodes(i).Name, p_oRS, p_strTypeTrans)
                    End If
                Next i
            Next
            hsAttributes = Nothing
            objListProp = Nothing

        Catch ex As Exception
            ' Gestion du StackTrace
            hsAttributes = Nothing
            objListProp = Nothing
            ' WriteStackTrace is shared state. The first error reported puts the stack trace
            ' between XML comment markers. After the flag is set, later errors carry only code
            ' 9005 and the message.
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[9005]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[9005]" & ex.Message)
            End If
        End Try
    End Sub

#End Region

#Region "Methodes Privees de Formatage"

    ''' <summary>
    ''' Fills the caller's recordset with one FIELDNAME/XMLID row per configuration leaf that is
    ''' flagged for the request's transaction type. The field names come from the table filled by
    ''' m_InitField.
    ''' </summary>
    Private Sub m_FormatExpField(ByRef p_objRS As Recordset, ByRef p_oValues As REQUESTDATA)
        Dim objXML As New XmlDocument
        ' With no resolver, loading the configuration does not fetch external DTDs or entities.
        objXML.XmlResolver = Nothing
        Dim strType As String
        Dim hsOrgField As New Collections.Hashtable(200)
        Try
            ' A missing TYPETRANS becomes "". That matches no code below, so the method returns
            ' early.
            If (p_oValues.Item("TYPETRANS") Is Nothing) Then
                strType = ""
            Else
                strType = p_oValues.Item("TYPETRANS").ToString()
            End If
            ' Initialise les champs en prenant en compte l'id du paramétrage
            m_InitField(hsOrgField, strType)

            ' ouverture du recordset
            p_objRS.CursorType = CursorTypeEnum.adOpenStatic
            ' The client-side static cursor lets the recordset be built in memory without a
            ' connection. ADO accepts Fields.Append only while the recordset is closed, so both
            ' columns must be appended before Open.
            p_objRS.CursorLocation = CursorLocationEnum.adUseClient
            p_objRS.Fields.Append("FIELDNAME", DataTypeEnum.adBSTR, 0, FieldAttributeEnum.adFldUnspecified, System.Reflection.Missing.Value)
            p_objRS.Fields.Append("XMLID", DataTypeEnum.adBSTR, 0, FieldAttributeEnum.adFldUnspecified, System.Reflection.Missing.Value)
            p_objRS.Open()

            ' Maps the request's numeric code to the attribute flag read on each leaf. For
            ' example, "20" and "3001" both give "mdt", and "-2" and "-3" both give "mdtcompxbe".
            ' Any other code, including "", returns here and leaves the recordset open with no
            ' rows.
            If String.Compare(strType, "1") = 0 Then
                strType = "vt"
            ElseIf String.Compare(strType, "2") = 0 Then
                strType = "do"
            ElseIf String.Compare(strType, "3") = 0 Then
                strType = "in"
            ElseIf String.Compare(strType, "4") = 0 Then
                strType = "co"
            ElseIf String.Compare(strType, "5") = 0 Then
                strType = "ch"
            ElseIf String.Compare(strType, "6") = 0 Then
                strType = "pr"
            ElseIf String.Compare(strType, "7") = 0 Then
                strType = "op"
            ElseIf String.Compare(strType, "0") = 0 Then
                strType = "ti"
            ElseIf String.Compare(strType, "-5") = 0 Then
                strType = "ticompxbe"
            ElseIf String.Compare(strType, "20") = 0 OrElse String.Compare(strType, "3001") = 0 Then
                strType = "mdt"
            ElseIf String.Compare(strType, "-2") = 0 OrElse String.Compare(strType, "-3") = 0 Then
                strType = "mdtcompxbe"
            ElseIf String.Compare(strType, "3000") = 0 Then
                strType = "ics"
            ElseIf String.Compare(strType, "3002") = 0 Then
                strType = "use"
            ElseIf String.Compare(strType, "-4") = 0 Then
                strType = "icscompxbe"
            Else
                Return
            End If

            ' The configuration is loaded only after a known type is found, so an unknown type
            ' never reads the file.
            objXML.Load(Exp_ModExpField)

            ' The beneficiary, mandate, ICS and user types each read one section. Every other type
            ' reads the eight general sections in the order listed, which sets the row order of
            ' the result.
            If (String.Compare(strType, "ti") = 0) OrElse (String.Compare(strType, "ticompxbe") = 0) Then
                m_UpdateRecordSet(hsOrgField, objXML, "Beneficiary", p_objRS, strType)
            ElseIf (String.Compare(strType, "mdt") = 0) OrElse (String.Compare(strType, "mdtcompxbe") = 0) Then
                m_UpdateRecordSet(hsOrgField, objXML, "Mandat", p_objRS, strType)
            ElseIf (String.Compare(strType, "ics") = 0) OrElse (String.Compare(strType, "icscompxbe") = 0) Then
                m_UpdateRecordSet(hsOrgField, objXML, "Ics", p_objRS, strType)
            ElseIf (String.Compare(strType, "use") = 0) Then
                m_UpdateRecordSet(hsOrgField, objXML, "Util", p_objRS, strType)
            Else
                m_UpdateRecordSet(hsOrgField, objXML, "General", p_objRS, strType)
                m_UpdateRecordSet(hsOrgField, objXML, "Parties", p_objRS, strType)
                m_UpdateRecordSet(hsOrgField, objXML, "Transfer", p_objRS, strType)
                m_UpdateRecordSet(hsOrgField, objXML, "Payment_advice", p_objRS, strType)
                m_UpdateRecordSet(hsOrgField, objXML, "Instructions", p_objRS, strType)
                m_UpdateRecordSet(hsOrgField, objXML, "Financing", p_objRS, strType)
                m_UpdateRecordSet(hsOrgField, objXML, "Declaration", p_objRS, strType)
                m_UpdateRecordSet(hsOrgField, objXML, "Invoices_list", p_objRS, strType)

                ' Remittance fields are added only when the request carries a non-empty
                ' "typetransact" value. This key is separate from TYPETRANS.
                If (Not p_oValues.Item("typetransact") Is Nothing) Then
                    If Not String.IsNullOrEmpty(p_oValues.Item("typetransact").ToString()) Then
                        m_UpdateRecordSet(hsOrgField, objXML, "Remittance", p_objRS, strType)
                    End If
                End If
            End If

            ' Update saves the last row left pending by m_UpdateRecordSet, and MoveFirst puts the
            ' caller on the first row.
            p_objRS.Update()
            p_objRS.MoveFirst()
            hsOrgField = Nothing
            objXML = Nothing


            Exit Sub

        Catch ex As Exception
            ' Gestion du StackTrace
            hsOrgField = Nothing
            objXML = Nothing
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[9004]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[9004]" & ex.Message)
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Runs the detail query for one transfer type on the caller's command. It writes the result as
    ''' a &lt;factvircom&gt;&lt;rows&gt; block to the open writer, with column ids looked up in
    ''' p_HashXmlId.
    ''' </summary>
    Private Sub m_GetFactVir(ByVal p_strField As String, ByVal p_strConstraint As String, ByVal p_strRemiseTab As String, ByVal p_strRemiseWhere As String, ByVal p_strRemiseOrder As String, ByRef p_hwdXmlFile As IO.StreamWriter, ByRef p_HashXmlId As Hashtable, ByVal p_strVirType As String, ByRef p_oCmd As Command)

        Dim iCol As Integer
        Dim strSQL As String = Nothing
        Dim oRS As Recordset = Nothing

        Try

            ' Codes "1", "2", "3", "4", "5" and "7" each pick their own SQL builder, and all of
            ' them receive 0 as the third argument. Only the "7" builder also receives the
            ' command. Any other code leaves strSQL as Nothing.
            If (String.Compare(p_strVirType, "4") = 0) Then
                ' recuperation des instructions des factures/virements vircom
                strSQL = m_GetSqlVircom(p_strField, p_strConstraint, 0, p_strRemiseTab, p_strRemiseWhere, p_strRemiseOrder)

            ElseIf (String.Compare(p_strVirType, "1") = 0) Then
                strSQL = m_GetSqlVircpteacpte(p_strField, p_strConstraint, 0, p_strRemiseTab, p_strRemiseWhere, p_strRemiseOrder)

            ElseIf (String.Compare(p_strVirType, "2") = 0) Then
                strSQL = m_GetSqlVirdom(p_strField, p_strConstraint, 0, p_strRemiseTab, p_strRemiseWhere, p_strRemiseOrder)

            ElseIf (String.Compare(p_strVirType, "3") = 0) Then
                strSQL = m_GetSqlVirint(p_strField, p_strConstraint, 0, p_strRemiseTab, p_strRemiseWhere, p_strRemiseOrder)

            ElseIf (String.Compare(p_strVirType, "5") = 0) Then
                strSQL = m_GetSqlChq(p_strField, p_strConstraint, 0, p_strRemiseTab, p_strRemiseWhere, p_strRemiseOrder)

            ElseIf (String.Compare(p_strVirType, "7") = 0) Then
                strSQL = m_GetSqlOp(p_strField, p_strConstraint, 0, p_strRemiseTab, p_strRemiseWhere, p_strRemiseOrder, p_oCmd)
            End If

            ' The command is reused with its existing connection, and only its text is replaced.
            p_oCmd.CommandText = strSQL
            oRS = p_oCmd.Execute

            ' An empty result writes nothing at all, not even an empty <factvircom> element.
            If Not oRS.EOF Then

                p_hwdXmlFile.Write("<factvircom><rows>")

                Do While Not oRS.EOF
                    p_hwdXmlFile.Write("<row>")
                    For iCol = 0 To oRS.Fields.Count - 1
                        ' Column names are upper-cased only for these two tests. IDTRSVIR is
                        ' always written with id 2, and IDREMISE is never written. These are the
                        ' two columns that m_InitSqlField appends to the select lists.
                        If (String.Compare(oRS.Fields.Item(iCol).Name.ToUpper, "IDTRSVIR") = 0) Then
                            p_hwdXmlFile.Write("<col i=""2""><![CDATA[" & oRS.Fields.Item(iCol).Value.ToString & "]]></col>")
                        ElseIf (String.Compare(oRS.Fields.Item(iCol).Name.ToUpper, "IDREMISE") <> 0) Then
                            ' Every other column must have its exact name as a key in p_HashXmlId.
                            ' If it does not, Item returns Nothing, ToString throws, and the error
                            ' surfaces as 9006. A NULL value becomes an empty CDATA section. For
                            ' example, NUMDOC mapped to "7" with IDTRSVIR 15 gives <row><col
                            ' i="7">…</col><col i="2"><![CDATA[15]]></col></row>.
                            p_hwdXmlFile.Write("<col i=""" & p_HashXmlId.Item(oRS.Fields.Item(iCol).Name).ToString & """><![CDATA[" & oRS.Fields.Item(iCol).Value.ToString & "]]></col>")
                        End If

                    Next
                    p_hwdXmlFile.Write("</row>")
                    oRS.MoveNext()
                Loop
                p_hwdXmlFile.Write("</rows></factvircom>")


            End If
            ' On the error path the recordset is released through FreeDbContext instead.
            oRS.Close()
            oRS = Nothing
            strSQL = Nothing
        Catch ex As Exception
            strSQL = Nothing
            Call FreeDbContext(oRS, Nothing, Nothing, 0)
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[9006]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[9006]" & ex.Message)
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Splits p_strField on the exact separator " , " into p_strFieldVircom1 and p_strFieldVircom2.
    ''' A list joined with a bare "," stays one entry. Entries that exactly match one of the
    ''' FACT_VIRCOM detail columns below go to p_strFieldVircom2, and all other entries go to
    ''' p_strFieldVircom1. Each builder is comma-joined after any text it already holds.
    ''' </summary>
    Private Sub m_InitSqlField(ByRef p_strFieldVircom1 As StringBuilder, ByRef p_strFieldVircom2 As StringBuilder, ByVal p_strIdRemise As String, ByVal p_strField As String)
        Dim arrSql() As String
        Dim iField As Integer
        Try
            ' The split pattern contains no regex metacharacters, so it behaves as a literal
            ' separator.
            arrSql = Regex.Split(p_strField, " , ")

            For iField = 0 To arrSql.GetLength(0) - 1
                ' Matches are exact and case-sensitive, so "FACT_VIRCOM.type" or extra spaces send
                ' the entry to the first list.
                If arrSql(iField) = "FACT_VIRCOM.TYPE" Then
                    If p_strFieldVircom2.Length = 0 Then
                        p_strFieldVircom2.Append(arrSql(iField))
                    Else
                        p_strFieldVircom2.Append(",")
                        p_strFieldVircom2.Append(arrSql(iField))
                    End If
                ElseIf arrSql(iField) = "FACT_VIRCOM.TYPE_XML" Then
                    If p_strFieldVircom2.Length = 0 Then
                        p_strFieldVircom2.Append(arrSql(iField))
                    Else
                        p_strFieldVircom2.Append(",")
                        p_strFieldVircom2.Append(arrSql(iField))
                    End If
                ElseIf arrSql(iField) = "FACT_VIRCOM.TYPEPAYE_XML" Then
                    If p_strFieldVircom2.Length = 0 Then
                        p_strFieldVircom2.Append(arrSql(iField))
                    Else
                        p_strFieldVircom2.Append(",")
                        p_strFieldVircom2.Append(arrSql(iField))
                    End If
                ElseIf arrSql(iField) = "FACT_VIRCOM.LIBELLE" Then
                    If p_strFieldVircom2.Length = 0 Then
                        p_strFieldVircom2.Append(arrSql(iField))
                    Else
                        p_strFieldVircom2.Append(",")
                        p_strFieldVircom2.Append(arrSql(iField))
                    End If
                ElseIf arrSql(iField) = "FACT_VIRCOM.SIGNE" Then
                    If p_strFieldVircom2.Length = 0 Then
                        p_strFieldVircom2.Append(arrSql(iField))
                    Else
                        p_strFieldVircom2.Append(",")
                        p_strFieldVircom2.Append(arrSql(iField))
                    End If
                ElseIf arrSql(iField) = "FACT_VIRCOM.REFINTERNE" Then
                    If p_strFieldVircom2.Length = 0 Then
                        p_strFieldVircom2.Append(arrSql(iField))
                    Else
                        p_strFieldVircom2.Append(",")
                        p_strFieldVircom2.Append(arrSql(iField))
                    End If
                ElseIf arrSql(iField) = "FACT_VIRCOM.REFBENEF" Then
                    If p_strFieldVircom2.Length = 0 Then
                        p_strFieldVircom2.Append(arrSql(iField))
                    Else
                        p_strFieldVircom2.Append(",")
                        p_strFieldVircom2.Append(arrSql(iField))
                    End If
                ElseIf arrSql(iField) = "FACT_VIRCOM.NUMDOC" Then
                    If p_strFieldVircom2.Length = 0 Then
                        p_strFieldVircom2.Append(arrSql(iField))
                    Else
                        p_strFieldVircom2.Append(",")
                        p_strFieldVircom2.Append(arrSql(iField))
                    End If
                ElseIf arrSql(iField) = "convert(varchar,FACT_VIRCOM.DATESAIS,103) AS DATESAIS" Then
                    If p_strFieldVircom2.Length = 0 Then
                        p_strFieldVircom2.Append(arrSql(iField))
                    Else
                        p_strFieldVircom2.Append(",")
                        p_strFieldVircom2.Append(arrSql(iField))
                    End If
                ElseIf arrSql(iField) = "TO_CHAR(FACT_VIRCOM.DATESAIS, 'DD/MM/YYYY') AS DATESAIS" Then
                    If p_strFieldVircom2.Length = 0 Then
                        p_strFieldVircom2.Append(arrSql(iField))
                    Else
                        p_strFieldVircom2.Append(",")
                        p_strFieldVircom2.Append(arrSql(iField))
                    End If
                ElseIf arrSql(iField) = "DATE_FORMAT(FACT_VIRCOM.DATESAIS, '%d/%m/%Y') AS DATESAIS" Then
                    If p_strFieldVircom2.Length = 0 Then
                        p_strFieldVircom2.Append(arrSql(iField))
                    Else
                        p_strFieldVircom2.Append(",")
                        p_strFieldVircom2.Append(arrSql(iField))
                    End If
                ElseIf arrSql(iField) = "FACT_VIRCOM.DATESAIS" Then
                    If p_strFieldVircom2.Length = 0 Then
                        p_strFieldVircom2.Append(arrSql(iField))
                    Else
                        p_strFieldVircom2.Append(",")
                        p_strFieldVircom2.Append(arrSql(iField))
                    End If
                ElseIf arrSql(iField) = "convert(varchar,FACT_VIRCOM.DATEECH,103) AS DATEECH" Then
                    If p_strFieldVircom2.Length = 0 Then
                        p_strFieldVircom2.Append(arrSql(iField))
                    Else
                        p_strFieldVircom2.Append(",")
                        p_strFieldVircom2.Append(arrSql(iField))
                    End If
                ElseIf arrSql(iField) = "TO_CHAR(FACT_VIRCOM.DATEECH, 'DD/MM/YYYY') AS DATEECH" Then
                    If p_strFieldVircom2.Length = 0 Then
                        p_strFieldVircom2.Append(arrSql(iField))
                    Else
                        p_strFieldVircom2.Append(",")
                        p_strFieldVircom2.Append(arrSql(iField))
                    End If
                ElseIf arrSql(iField) = "DATE_FORMAT(FACT_VIRCOM.DATEECH, '%d/%m/%Y') AS DATEECH" Then
                    If p_strFieldVircom2.Length = 0 Then
                        p_strFieldVircom2.Append(arrSql(iField))
                    Else
                        p_strFieldVircom2.Append(",")
                        p_strFieldVircom2.Append(arrSql(iField))
                    End If
                ElseIf arrSql(iField) = "FACT_VIRCOM.DATEECH" Then
                    If p_strFieldVircom2.Length = 0 Then
                        p_strFieldVircom2.Append(arrSql(iField))
                    Else
                        p_strFieldVircom2.Append(",")
                        p_strFieldVircom2.Append(arrSql(iField))
                    End If
                ElseIf arrSql(iField) = "FACT_VIRCOM.MONTANTPAYE" Then
                    If p_strFieldVircom2.Length = 0 Then
                        p_strFieldVircom2.Append(arrSql(iField))
                    Else
                        p_strFieldVircom2.Append(",")
                        p_strFieldVircom2.Append(arrSql(iField))
                    End If
                ElseIf arrSql(iField) = "FACT_VIRCOM.CURRENCY_AMOUNT" Then
                    If p_strFieldVircom2.Length = 0 Then
                        p_strFieldVircom2.Append(arrSql(iField))
                    Else
                        p_strFieldVircom2.Append(",")
                        p_strFieldVircom2.Append(arrSql(iField))
                    End If
                ElseIf arrSql(iField) = "FACT_VIRCOM.MONTANTFACTURE" Then
                    If p_strFieldVircom2.Length = 0 Then
                        p_strFieldVircom2.Append(arrSql(iField))
                    Else
                        p_strFieldVircom2.Append(",")
                        p_strFieldVircom2.Append(arrSql(iField))
                    End If
                ElseIf arrSql(iField) = "(FACT_VIRCOM.MONTANTFACTURE - FACT_VIRCOM.MONTANTPAYE) AS GAP" Then
                    If p_strFieldVircom2.Length = 0 Then
                        p_strFieldVircom2.Append(arrSql(iField))
                    Else
                        p_strFieldVircom2.Append(",")
                        p_strFieldVircom2.Append(arrSql(iField))
                    End If
                ElseIf arrSql(iField) = "FACT_VIRCOM.JUSTIFICATION" Then
                    If p_strFieldVircom2.Length = 0 Then
                        p_strFieldVircom2.Append(arrSql(iField))
                    Else
                        p_strFieldVircom2.Append(",")
                        p_strFieldVircom2.Append(arrSql(iField))
                    End If
                ElseIf arrSql(iField) = "FACT_VIRCOM.ADD_INFO" Then
                    If p_strFieldVircom2.Length = 0 Then
                        p_strFieldVircom2.Append(arrSql(iField))
                    Else
                        p_strFieldVircom2.Append(",")
                        p_strFieldVircom2.Append(arrSql(iField))
                    End If
                Else
                    If p_strFieldVircom1.Length = 0 Then
                        p_strFieldVircom1.Append(arrSql(iField))
                    Else
                        p_strFieldVircom1.Append(",")
                        p_strFieldVircom1.Append(arrSql(iField))
                    End If
                End If
            Next iField
            ' The remittance id expression and VIR.IDTRSVIR are always added to the first list.
            ' They are added to the second list only if it already holds a detail column, so a
            ' field list with no detail columns leaves it empty. For example, "A ,
            ' FACT_VIRCOM.NUMDOC" with id "R.IDREMISE" gives "A,R.IDREMISE,VIR.IDTRSVIR" and
            ' "FACT_VIRCOM.NUMDOC,R.IDREMISE,VIR.IDTRSVIR".
            If Not String.IsNullOrEmpty(p_strIdRemise) Then
                If p_strFieldVircom1.Length = 0 Then
                    p_strFieldVircom1.Append(p_strIdRemise)
                    p_strFieldVircom1.Append(",VIR.IDTRSVIR")
                Else
                    p_strFieldVircom1.Append(",")
                    p_strFieldVircom1.Append(p_strIdRemise)
                    p_strFieldVircom1.Append(",VIR.IDTRSVIR")
                End If
                If p_strFieldVircom2.Length <> 0 Then
                    p_strFieldVircom2.Append(",")
                    p_strFieldVircom2.Append(p_strIdRemise)
                    p_strFieldVircom2.Append(",VIR.IDTRSVIR")
                End If
            Else

                ' Without a remittance id, only VIR.IDTRSVIR is added, following the same rule for
                ' the second list.
                If p_strFieldVircom1.Length = 0 Then
                    p_strFieldVircom1.Append("VIR.IDTRSVIR")
                Else
                    p_strFieldVircom1.Append(",VIR.IDTRSVIR")
                End If
                If p_strFieldVircom2.Length <> 0 Then
                    p_strFieldVircom2.Append(",VIR.IDTRSVIR")
                End If

            End If

        Catch ex As Exception
            ' Gestion du StackTrace
            If Not WriteStackTrace Then
                ' Like the other methods here, only the first error reported while the shared flag
                ' is unset includes the stack trace.
                WriteStackTrace = True
                RaiseComException("[9009]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[9009]" & ex.Message)
            End If
        End Try
    End Sub

#End Region

#End Region


End Class
