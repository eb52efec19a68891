' Builds the column list and value list of SQL INSERT statements for temporary import tables from
' a source XML document, and creates the batch row those imports belong to. Each
' m_GetValueFromXmlFor...Tmp method walks one subtree of the import configuration
' (NavXmlImpConfigFile) and handles its "name" entries one at a time. An entry with v="1" reads
' its value from the source XML at the entry's p path, while the beneficiary, transfer and invoice
' methods give other entries a fixed or session-derived value from the matching
' m_SetHiddenValue... method. Values then pass through m_CtrlI and FormatValue, except in the URL
' method, and are appended to two StringBuilders that the caller shares across calls, so several
' sections can extend one INSERT. m_CreateBatchId inserts into DTSPAYBATCH and
' DTSPAYSTATUS_PAYBATCH through the given ADODB command and returns the new IDBATCH by reference.
Imports System.Xml
Imports System.Xml.XPath
Imports System.IO
Imports ADODB
Imports System.Globalization
Imports SevenZip

Partial Public Class ImplIMP
    Inherits ZALDALIN.BASE

#Region "Private function for processing XML file"

    ''' <summary>
    ''' Hidden value for payee and payor
    ''' </summary>
    ''' <param name="p_strValue"></param>
    ''' <param name="p_strXmlPath"></param>
    ''' <remarks></remarks>
    Private Sub m_SetHiddenValueBenef(ByRef p_strValue As String, ByVal p_strXmlPath As String)

        ' Paths are matched with Contains, so a branch fires when the fragment appears anywhere in
        ' the path, and only the first matching branch runs. A path that matches no branch leaves
        ' p_strValue as the caller passed it, which is "" from m_GetValueFromXmlForBenefTmp.
        Try
            ' Payee and payor share most branches. The user-name branch below tests only the payee
            ' path, so a payor status_vuname path matches none of these branches and its value
            ' stays unchanged.
            If p_strXmlPath.Contains("payee/validtiers") Or p_strXmlPath.Contains("payor/validtiers") Then
                p_strValue = "0"

            ElseIf p_strXmlPath.Contains("payee/status_vuname") Then
                'USER NAME
                If Not String.IsNullOrEmpty(User_Name) Then
                    ' A null or empty User_Name becomes "" rather than Nothing, so the later
                    ' string calls in the caller always get a non-null value.
                    p_strValue = String.Copy(User_Name)
                Else
                    p_strValue = ""
                End If
            ElseIf p_strXmlPath.Contains("payee/status_fullvuname") Or p_strXmlPath.Contains("payor/status_fullvuname") Then
                'FULL USER NAME
                If Not String.IsNullOrEmpty(Entity_Name) Then
                    ' The full-name column here is filled from Entity_Name, the same source the
                    ' vpname branch uses, whereas the transfer section fills its fullvuname from
                    ' FullUser_Name.
                    p_strValue = String.Copy(Entity_Name)
                Else
                    p_strValue = ""
                End If

            ElseIf p_strXmlPath.Contains("payee/status_action") Or p_strXmlPath.Contains("payor/status_action") Then
                'STATUS ACTION
                p_strValue = "0"

            ElseIf p_strXmlPath.Contains("payee/source") Or p_strXmlPath.Contains("payor/source") Then
                'SOURCE
                p_strValue = "1"

            ElseIf p_strXmlPath.Contains("payee/vpname") Or p_strXmlPath.Contains("payor/vpname") Then
                'VPNAME
                If Not String.IsNullOrEmpty(Entity_Name) Then
                    p_strValue = String.Copy(Entity_Name)
                Else
                    p_strValue = ""
                End If
            End If

        Catch ex As Exception
            ' Error convention shared by every method in this file: the first error, reported
            ' while the shared WriteStackTrace flag is False, sets the flag and carries the stack
            ' trace. After that, errors carry only the code and the message unless other code
            ' clears the flag.
            If WriteStackTrace = False Then
                WriteStackTrace = True
                ' The stack trace is wrapped in "<!--" and "-->", so it travels inside the message
                ' text as a markup comment after the "[1010]" code.
                RaiseComException("[1010]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[1010]" & ex.Message)
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Hidden value for invoice/fee
    ''' </summary>
    ''' <param name="p_strValue"></param>
    ''' <param name="p_strElmnt"></param>
    ''' <param name="p_lngIdTrsVir"></param>
    ''' <remarks></remarks>
    Private Sub m_SetHiddenValueFact(ByRef p_strValue As String, ByVal p_strElmnt As String, ByVal p_lngIdTrsVir As Long)

        ' p_strElmnt is the configuration path after %i% has been expanded. Because of Contains,
        ' "invoice_type" also matches longer names such as "invoice_typexml...", so a hidden entry
        ' with such a path also receives the invoice_type value.
        Try
            If p_strElmnt.Contains("invoice_idtrsvir") Then
                ' The caller's transfer id is written as plain digits, for example 42 becomes
                ' "42".
                p_strValue = CStr(p_lngIdTrsVir)
            ElseIf p_strElmnt.Contains("invoice_vuname") Then
                If Not String.IsNullOrEmpty(User_Name) Then
                    p_strValue = String.Copy(User_Name)
                Else
                    p_strValue = ""
                End If
            ElseIf p_strElmnt.Contains("invoice_vpname") Then
                If Not String.IsNullOrEmpty(Entity_Name) Then
                    p_strValue = String.Copy(Entity_Name)
                Else
                    p_strValue = ""
                End If

            ElseIf p_strElmnt.Contains("invoice_type") Then
                p_strValue = "380"

            ElseIf p_strElmnt.Contains("invoice_sign") Then
                p_strValue = "1"


            End If

        Catch ex As Exception
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[1008]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[1008]" & ex.Message)
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Hidden value for transfer
    ''' </summary>
    ''' <param name="p_strValue"></param>
    ''' <param name="p_strXmlPath"></param>
    ''' <param name="p_strRandomed"></param>
    ''' <param name="p_strDateTime"></param>
    ''' <param name="p_strLevel"></param>
    ''' <remarks></remarks>
    Private Sub m_SetHiddenValueVir(ByRef p_strValue As String, ByVal p_strXmlPath As String, _
                                    ByRef p_strRandomed As String, ByRef p_strDateTime As String, _
                                    ByVal p_strVirType As String, ByVal p_strLevel As String)

        ' As in the other hidden-value setters, a path that matches no branch keeps the caller's
        ' value, which is "" from m_GetValueFromXmlForVirTmp.
        Try
            ' Branch order matters with Contains: "general/status_date" and
            ' "general/status_vuname" also contain "general/status", so they must be tested before
            ' the status branch. Moving them below it would give them "6" or "1". In the status
            ' branch a level of exactly "RM" (case-sensitive) gives "6", and any other level gives
            ' "1".
            If p_strXmlPath.Contains("general/source") Then
                'SOURCE
                p_strValue = "1"

            ElseIf p_strXmlPath.Contains("general/reparti") Then
                p_strValue = "0"

            ElseIf p_strXmlPath.Contains("general/status_date") Then
                'STATUS DATE
                p_strValue = "{fn now()}"

            ElseIf p_strXmlPath.Contains("general/status_vuname") Then
                'USER NAME
                If Not String.IsNullOrEmpty(User_Name) Then
                    p_strValue = String.Copy(User_Name)
                Else
                    p_strValue = ""
                End If

            ElseIf p_strXmlPath.Contains("general/date_time_creat") Then
                'DATE TIME CREAT
                m_objDateTime = m_objDateTime.AddSeconds(1)
                ' The custom format yields an ODBC timestamp escape such as {ts 'yyyy-MM-dd
                ' HH:mm:ss'}. The backslashes make t, s and the quotes literal, and InvariantInfo
                ' keeps the digits and separators the same on every culture. The shared field
                ' m_objDateTime is advanced one second before each use, so successive creation
                ' timestamps from this branch differ by at least one second. The text is also
                ' returned to the caller through p_strDateTime.
                p_strDateTime = m_objDateTime.ToString("{\t\s \'yyyy-MM-dd HH:mm:ss\'}", DateTimeFormatInfo.InvariantInfo)
                p_strValue = String.Copy(p_strDateTime)

            ElseIf p_strXmlPath.Contains("general/random") Then
                'RANDOM
                Dim l_objRandomNumber As New Random
                ' Next(n) returns 0 to n-1. The upper bound is the instance's hash code with the
                ' sign bit cleared, so it is never negative, and a hash of 0 makes Next(0) return
                ' 0. The number is also returned through p_strRandomed.
                p_strRandomed = l_objRandomNumber.Next(l_objRandomNumber.GetHashCode And Integer.MaxValue).ToString
                p_strValue = String.Copy(p_strRandomed)
                l_objRandomNumber = Nothing

            ElseIf p_strXmlPath.Contains("general/rec_date") Then
                'DATE
                p_strValue = "{fn now()}"

            ElseIf p_strXmlPath.Contains("general/vpname") Then
                'VPNAME
                If Not String.IsNullOrEmpty(Entity_Name) Then
                    p_strValue = String.Copy(Entity_Name)
                Else
                    p_strValue = ""
                End If

            ElseIf p_strXmlPath.Contains("general/vuname") Then
                'VUNAME
                If Not String.IsNullOrEmpty(User_Name) Then
                    p_strValue = String.Copy(User_Name)
                Else
                    p_strValue = ""
                End If

            ElseIf p_strXmlPath.Contains("general/fullvuname") Then
                'Full User name
                If Not String.IsNullOrEmpty(FullUser_Name) Then
                    p_strValue = String.Copy(FullUser_Name)
                Else
                    p_strValue = ""
                End If

            ElseIf p_strXmlPath.Contains("general/status") Then
                'STATUS
                If String.Compare(p_strLevel, "RM") = 0 Then
                    'Rapproch
                    p_strValue = "6"
                Else
                    'new
                    p_strValue = "1"
                End If

            ElseIf p_strXmlPath.Contains("transfer/vir_mode") Then
                'Mode de paiement
                'VIR_MODE
                If String.Compare(p_strVirType, "vts") = 0 Then
                    ' The "vts" type and the three types tested in the next condition all produce
                    ' "2".
                    p_strValue = "2"
                ElseIf (String.Compare(p_strVirType, "vdom") = 0) Or (String.Compare(p_strVirType, "vint") = 0) Or (String.Compare(p_strVirType, "chq") = 0) Then
                    p_strValue = "2"
                Else
                    ' Any other transfer type gets an empty mode. Because String.Compare is
                    ' case-sensitive here, "VTS" also falls into this branch.
                    p_strValue = ""
                End If

            ElseIf p_strXmlPath.Contains("transfer/acc_frais") Then
                'ACC_FRAIS
                p_strValue = "0"

            End If

        Catch ex As Exception
            If WriteStackTrace = False Then
                WriteStackTrace = True
                ' Code [1001] identifies a failure in the transfer hidden-value setter. The stack
                ' trace is attached only under the WriteStackTrace rule described above.
                RaiseComException("[1001]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[1001]" & ex.Message)
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Get value from xml file for url tag for temporary table
    ''' </summary>
    ''' <param name="p_strConfXmlPath"></param>
    ''' <param name="p_objXmlDoc"></param>
    ''' <param name="p_strSQLInsertB"></param>
    ''' <param name="p_strSQLInsertE"></param>
    ''' <param name="p_oCmd"></param>
    ''' <remarks></remarks>
    Private Sub m_GetValueFromXmlForUrlvirTmp(ByVal p_strConfXmlPath As String, _
                                           ByRef p_objXmlDoc As XPathNavigator, _
                                           ByRef p_strSQLInsertB As System.Text.StringBuilder, _
                                           ByRef p_strSQLInsertE As System.Text.StringBuilder, _
                                           ByRef p_oCmd As ADODB.Command, _
                                           ByVal p_i As Integer)

        Dim l_objXmlReader As XmlReader
        Dim l_objNavigator As XPathNavigator = Nothing
        Dim l_intSeparatorPosition As Integer
        Dim l_strType As String
        Dim l_strFromXml As String = Nothing
        Dim l_strField As String = Nothing
        Dim l_strXmlPath As String = Nothing
        Try
            ' ReadSubtree gives a reader limited to the selected configuration element. If
            ' p_strConfXmlPath selects nothing, SelectSingleNode returns Nothing, and the call
            ' fails into the catch with code [1060].
            l_objXmlReader = NavXmlImpConfigFile.SelectSingleNode(p_strConfXmlPath).ReadSubtree()
            'Read XML
            While l_objXmlReader.Read = True
                ' Only nodes named "name" are processed; text, whitespace and other nodes the Read
                ' loop visits are ignored.
                If String.Compare(l_objXmlReader.Name, "name") = 0 Then
                    ' The attributes are read before ReadString because ReadString moves the
                    ' reader off the start tag, where they are no longer available.
                    Dim l_strFromConfigFile As String = l_objXmlReader.GetAttribute("v", "")

                    l_strType = l_objXmlReader.GetAttribute("type", "")
                    l_strXmlPath = l_objXmlReader.GetAttribute("p", "")
                    l_strFromXml = ""
                    ' The %i% placeholder selects the occurrence for this call. For example, a p
                    ' of "url[%i%]/path" with p_i = 3 becomes "url[3]/path".
                    l_strXmlPath = l_strXmlPath.Replace("%i%", p_i)
                    ' The element's text content is the column text appended to p_strSQLInsertB.
                    l_strField = l_objXmlReader.ReadString
                    'If the field is present in each URL tag
                    If String.Compare(l_strFromConfigFile, "1") = 0 Then
                        'Get value from Xml file
                        l_objNavigator = p_objXmlDoc.SelectSingleNode(l_strXmlPath)
                        If l_objNavigator IsNot Nothing Then
                            ' Trim drops surrounding whitespace. A missing node leaves
                            ' l_strFromXml as "", and so does an entry whose v is not "1", because
                            ' this method has no hidden-value fallback.
                            l_strFromXml = l_objNavigator.Value.Trim

                        End If
                        l_objNavigator = Nothing
                    End If
                    ' Unlike the other sections, an empty value skips the entry entirely, so no
                    ' column and no value are added for it.
                    If Not String.IsNullOrEmpty(l_strFromXml) Then


                        'search the position of '/' or '\' caracter
                        l_intSeparatorPosition = l_strFromXml.LastIndexOf("/"c)
                        ' A position of 0 is treated like "not found", so a value starting with
                        ' "/" with no other slash falls back to searching for a backslash.
                        If l_intSeparatorPosition <= 0 Then
                            l_intSeparatorPosition = l_strFromXml.LastIndexOf("\"c)

                        End If
                        ' The value is split into folder and file name, each quoted with its
                        ' single quotes doubled. For example, "in/o'k/a.pdf" becomes
                        ' 'in/o''k','a.pdf'. A value with no usable separator, such as "a.pdf",
                        ' adds nothing.
                        If l_intSeparatorPosition > 0 Then
                            'cut the path
                            l_strFromXml = "'" & l_strFromXml.Substring(0, l_intSeparatorPosition).Replace("'", "''") & "','" & l_strFromXml.Substring(l_intSeparatorPosition + 1).Replace("'", "''") & "'"

                            'Set value to insert command text
                            'Insert fields
                            If p_strSQLInsertB.Length = 0 Then
                                ' A comma is written only between items. Because the builders may
                                ' already hold text from an earlier section, the comma is also
                                ' prepended on the first entry of this call, so calls chain onto
                                ' one INSERT.
                                p_strSQLInsertB.Append(l_strField.ToString)
                            Else
                                p_strSQLInsertB.Append(",")
                                p_strSQLInsertB.Append(l_strField.ToString)
                            End If

                            'Insert values
                            If p_strSQLInsertE.Length = 0 Then
                                ' The split value enters the value list as two comma-separated
                                ' literals, while the field list above receives one piece of
                                ' column text.
                                p_strSQLInsertE.Append(l_strFromXml.ToString)
                            Else
                                p_strSQLInsertE.Append(",")
                                p_strSQLInsertE.Append(l_strFromXml.ToString)
                            End If
                        End If
                    End If
                End If
            End While
            l_objXmlReader = Nothing
            l_strField = Nothing
            l_strFromXml = Nothing
            l_strXmlPath = Nothing
            l_strType = Nothing
        Catch ex As Exception
            l_objXmlReader = Nothing
            l_strField = Nothing
            l_strFromXml = Nothing
            l_strXmlPath = Nothing
            l_strType = Nothing
            l_objNavigator = Nothing
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[1060]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[1060]" & ex.Message)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Get value from xml file for benef tag for temporary table
    ''' </summary>
    ''' <param name="p_strConfXmlPath"></param>
    ''' <param name="p_objXmlDoc"></param>
    ''' <param name="p_strSQLInsertB"></param>
    ''' <param name="p_strSQLInsertE"></param>
    ''' <param name="p_oCmd"></param>
    ''' <remarks></remarks>
    Private Sub m_GetValueFromXmlForBenefTmp(ByVal p_strConfXmlPath As String, _
                                             ByRef p_objXmlDoc As XPathNavigator, _
                                             ByRef p_strSQLInsertB As System.Text.StringBuilder, _
                                             ByRef p_strSQLInsertE As System.Text.StringBuilder, _
                                             ByRef p_oCmd As ADODB.Command, _
                                             ByVal p_strVirType As String, ByVal p_strLevel As String)

        Dim l_objXmlReader As XmlReader
        Dim l_objNavigator As XPathNavigator = Nothing
        Dim l_strType As String
        Dim l_strFromXml As String = Nothing
        Dim l_strField As String = Nothing
        Dim l_strXmlPath As String = Nothing
        Try
            ' Every "name" entry in this subtree adds one column and one value, even when the
            ' value is empty, so the two lists grow in step.
            l_objXmlReader = NavXmlImpConfigFile.SelectSingleNode(p_strConfXmlPath).ReadSubtree()
            'Read XML
            While l_objXmlReader.Read = True
                If String.Compare(l_objXmlReader.Name, "name") = 0 Then
                    ' v="1" takes the value from the source XML. Any other v goes to
                    ' m_SetHiddenValueBenef with the raw p path, which is not %i%-expanded in this
                    ' method.
                    Dim l_strFromConfigFile As String = l_objXmlReader.GetAttribute("v", "")
                    l_strType = l_objXmlReader.GetAttribute("type", "")
                    l_strXmlPath = l_objXmlReader.GetAttribute("p", "")
                    l_strFromXml = ""

                    l_strField = l_objXmlReader.ReadString

                    If String.Compare(l_strFromConfigFile, "1") = 0 Then

                        l_objNavigator = p_objXmlDoc.SelectSingleNode(l_strXmlPath)
                        If l_objNavigator IsNot Nothing Then
                            ' A missing node leaves "", which is then passed on like any other
                            ' value.
                            l_strFromXml = l_objNavigator.Value.Trim

                        End If
                        l_objNavigator = Nothing
                    Else

                        ' l_strFromXml is "" on entry, so a path that none of the benef branches
                        ' match yields an empty value.
                        m_SetHiddenValueBenef(l_strFromXml, l_strXmlPath)
                    End If
                    'ADD FOR DBINSERT
                    m_CtrlI(l_strXmlPath, l_strFromXml, p_oCmd, "benef", p_strLevel)

                    ' m_CtrlI, called just above, receives the literal "benef" where the other
                    ' sections pass p_strVirType. The value appended below is whatever FormatValue
                    ' leaves in l_strFromXml for this entry's type attribute.
                    FormatValue(l_strFromXml, l_strType)
                    'Insert fields
                    If p_strSQLInsertB.Length = 0 Then
                        ' Same comma rule as the other sections: the separator depends on the
                        ' builder's current length, not on whether this is the first entry of the
                        ' call.
                        p_strSQLInsertB.Append(l_strField.ToString)
                    Else
                        p_strSQLInsertB.Append(",")
                        p_strSQLInsertB.Append(l_strField.ToString)
                    End If

                    'Insert values
                    If p_strSQLInsertE.Length = 0 Then
                        p_strSQLInsertE.Append(l_strFromXml.ToString)
                    Else
                        p_strSQLInsertE.Append(",")
                        p_strSQLInsertE.Append(l_strFromXml.ToString)
                    End If


                End If
            End While
            l_objXmlReader = Nothing
            l_strField = Nothing
            l_strFromXml = Nothing
            l_strXmlPath = Nothing
            l_strType = Nothing
        Catch ex As Exception
            l_objXmlReader = Nothing
            l_strField = Nothing
            l_strFromXml = Nothing
            l_strXmlPath = Nothing
            l_strType = Nothing
            l_objNavigator = Nothing
            If WriteStackTrace = False Then
                WriteStackTrace = True
                ' Code [1009] is also used by m_GetValueFromXmlForFactTmp.
                RaiseComException("[1009]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[1009]" & ex.Message)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Get value from xml file for transfer tag for temporary table
    ''' </summary>
    ''' <param name="p_strConfXmlPath"></param>
    ''' <param name="p_objXmlDoc"></param>
    ''' <param name="p_strRandomed"></param>
    ''' <param name="p_strDateTime"></param>
    ''' <param name="p_strSQLInsertB"></param>
    ''' <param name="p_strSQLInsertE"></param>
    ''' <param name="p_oCmd"></param>
    ''' <param name="p_strLevel"></param>
    ''' <remarks></remarks>
    Private Sub m_GetValueFromXmlForVirTmp(ByVal p_strConfXmlPath As String, _
                                           ByRef p_objXmlDoc As XPathNavigator, _
                                           ByRef p_strRandomed As String, _
                                           ByRef p_strDateTime As String, _
                                           ByRef p_strSQLInsertB As System.Text.StringBuilder, _
                                           ByRef p_strSQLInsertE As System.Text.StringBuilder, _
                                           ByRef p_oCmd As ADODB.Command, _
                                           ByVal p_strVirType As String, ByVal p_strLevel As String)

        Dim l_objXmlReader As XmlReader
        Dim l_objNavigator As XPathNavigator = Nothing
        Dim l_strType As String
        Dim l_strFromXml As String = Nothing
        Dim l_strField As String = Nothing
        Dim l_strXmlPath As String = Nothing
        Try
            ' Same configuration walk as the benef section, but hidden entries go to
            ' m_SetHiddenValueVir, which can set p_strRandomed and p_strDateTime by reference.
            l_objXmlReader = NavXmlImpConfigFile.SelectSingleNode(p_strConfXmlPath).ReadSubtree()
            'Read XML
            While l_objXmlReader.Read = True
                If String.Compare(l_objXmlReader.Name, "name") = 0 Then
                    Dim l_strFromConfigFile As String = l_objXmlReader.GetAttribute("v", "")
                    l_strType = l_objXmlReader.GetAttribute("type", "")
                    l_strXmlPath = l_objXmlReader.GetAttribute("p", "")
                    l_strFromXml = ""

                    l_strField = l_objXmlReader.ReadString

                    ' A hidden entry for the random or creation-time path writes its value both
                    ' into this row and back to the caller through the ByRef strings, so the
                    ' caller sees exactly the values inserted.
                    If String.Compare(l_strFromConfigFile, "1") = 0 Then
                        'Get value from Xml file
                        l_objNavigator = p_objXmlDoc.SelectSingleNode(l_strXmlPath)
                        If l_objNavigator IsNot Nothing Then
                            ' A missing node leaves the value "", which m_CtrlI and FormatValue
                            ' then receive.
                            l_strFromXml = l_objNavigator.Value.Trim

                        End If
                        l_objNavigator = Nothing
                    Else
                        'Memorise field has a hidden value
                        m_SetHiddenValueVir(l_strFromXml, l_strXmlPath, p_strRandomed, p_strDateTime, p_strVirType, p_strLevel)
                    End If

                    'ADD FOR DBINSERT
                    m_CtrlI(l_strXmlPath, l_strFromXml, p_oCmd, p_strVirType, p_strLevel)

                    ' In this section m_CtrlI receives the caller's transfer type and level.
                    ' FormatValue gets the entry's type attribute, and its result is what reaches
                    ' the value list.
                    FormatValue(l_strFromXml, l_strType)
                    'Insert fields

                    If p_strSQLInsertB.Length = 0 Then
                        ' Each entry appends exactly one column, which keeps its position aligned
                        ' with the value appended below.
                        p_strSQLInsertB.Append(l_strField.ToString)
                    Else
                        p_strSQLInsertB.Append(",")
                        p_strSQLInsertB.Append(l_strField.ToString)
                    End If

                    'Insert values
                    If p_strSQLInsertE.Length = 0 Then
                        p_strSQLInsertE.Append(l_strFromXml.ToString)
                    Else
                        p_strSQLInsertE.Append(",")
                        p_strSQLInsertE.Append(l_strFromXml.ToString)
                    End If


                End If


            End While
            l_objXmlReader = Nothing
            l_strField = Nothing
            l_strFromXml = Nothing
            l_strXmlPath = Nothing
            l_strType = Nothing
        Catch ex As Exception
            l_objXmlReader = Nothing
            l_strField = Nothing

            l_strFromXml = Nothing
            l_strXmlPath = Nothing
            l_strType = Nothing
            l_objNavigator = Nothing

            If WriteStackTrace = False Then
                WriteStackTrace = True
                ' Code [1003] identifies the transfer section.
                RaiseComException("[1003]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[1003]" & ex.Message)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Get value from xml file for fact tag for temporary table
    ''' </summary>
    ''' <param name="p_strConfXmlPath"></param>
    ''' <param name="p_objXmlDoc"></param>
    ''' <param name="p_strSQLInsertB"></param>
    ''' <param name="p_strSQLInsertE"></param>
    ''' <param name="p_oCmd"></param>
    ''' <param name="p_strLevel"></param>
    ''' <remarks></remarks>
    Private Sub m_GetValueFromXmlForFactTmp(ByVal p_strConfXmlPath As String, _
                                            ByRef p_objXmlDoc As XPathNavigator, _
                                            ByRef p_strSQLInsertB As System.Text.StringBuilder, _
                                            ByRef p_strSQLInsertE As System.Text.StringBuilder, _
                                            ByRef p_oCmd As ADODB.Command, _
                                            ByVal p_strVirType As String, _
                                            ByVal p_i As Integer, ByVal p_lngIdTrsVir As Long _
                                            , ByVal p_strLevel As String)

        Dim l_objXmlReader As XmlReader
        Dim l_objNavigator As XPathNavigator = Nothing
        Dim l_strType As String
        Dim l_strFromXml As String = Nothing
        Dim l_strField As String = Nothing
        Dim l_strXmlPath As String = Nothing
        Try
            ' The configuration subtree is walked once per call. The caller chooses which
            ' occurrence in the source XML to use through p_i.
            l_objXmlReader = NavXmlImpConfigFile.SelectSingleNode(p_strConfXmlPath).ReadSubtree()
            'Read XML
            While l_objXmlReader.Read = True
                If String.Compare(l_objXmlReader.Name, "name") = 0 Then
                    Dim l_strFromConfigFile As String = l_objXmlReader.GetAttribute("v", "")
                    l_strType = l_objXmlReader.GetAttribute("type", "")
                    l_strXmlPath = l_objXmlReader.GetAttribute("p", "")
                    l_strFromXml = ""
                    ' The %i% placeholder is expanded before both the XML lookup and the
                    ' hidden-value match, so hidden entries are matched on the expanded path.
                    l_strXmlPath = l_strXmlPath.Replace("%i%", p_i)
                    l_strField = l_objXmlReader.ReadString

                    ' Hidden entries use m_SetHiddenValueFact, which is also given p_lngIdTrsVir
                    ' for the transfer id column.
                    If String.Compare(l_strFromConfigFile, "1") = 0 Then
                        'Get value from Xml file
                        l_objNavigator = p_objXmlDoc.SelectSingleNode(l_strXmlPath)
                        If l_objNavigator IsNot Nothing Then
                            l_strFromXml = l_objNavigator.Value.Trim
                            ' The default applies only when the node exists and its trimmed text
                            ' is empty; a missing node stays "". Paths containing
                            ' "invoice_typexml", which includes "invoice_typexml_payee", keep
                            ' their empty value.
                            If l_strXmlPath.Contains("invoice_type") _
                                AndAlso Not l_strXmlPath.Contains("invoice_typexml_payee") _
                                AndAlso Not l_strXmlPath.Contains("invoice_typexml") _
                                AndAlso String.IsNullOrEmpty(l_strFromXml) Then
                                ' The same value that the sign mapping below gives an unrecognised
                                ' sign.
                                l_strFromXml = "10000"
                            End If

                            ' Contains also catches longer names that begin with invoice_sign.
                            If l_strXmlPath.Contains("invoice_sign") Then
                                ' The comparison is exact and case-sensitive after Trim: " DEBIT "
                                ' becomes "1", "CREDIT" becomes "2", and "debit" or an empty value
                                ' becomes "10000".
                                If String.Compare(l_strFromXml, "DEBIT") = 0 Then
                                    l_strFromXml = "1"
                                ElseIf String.Compare(l_strFromXml, "CREDIT") = 0 Then
                                    l_strFromXml = "2"
                                Else
                                    'Undefined
                                    l_strFromXml = "10000"
                                End If
                            End If

                        End If
                        ' Values from the source XML, including the mapped ones, go through
                        ' m_CtrlI and FormatValue just like hidden values.
                        l_objNavigator = Nothing
                    Else
                        'Memorise field has a hidden value
                        m_SetHiddenValueFact(l_strFromXml, l_strXmlPath, p_lngIdTrsVir)

                    End If

                    'ADD FOR DBINSERT
                    m_CtrlI(l_strXmlPath, l_strFromXml, p_oCmd, p_strVirType, p_strLevel)

                    FormatValue(l_strFromXml, l_strType)
                    'Insert fields
                    If p_strSQLInsertB.Length = 0 Then
                        p_strSQLInsertB.Append(l_strField.ToString)
                    Else
                        p_strSQLInsertB.Append(",")
                        p_strSQLInsertB.Append(l_strField.ToString)
                    End If

                    'Insert values
                    If p_strSQLInsertE.Length = 0 Then
                        p_strSQLInsertE.Append(l_strFromXml.ToString)
                    Else
                        p_strSQLInsertE.Append(",")
                        p_strSQLInsertE.Append(l_strFromXml.ToString)
                    End If


                End If


            End While
            l_objXmlReader = Nothing
            l_strField = Nothing
            l_strFromXml = Nothing
            l_strXmlPath = Nothing
            l_strType = Nothing
        Catch ex As Exception
            l_objNavigator = Nothing
            l_objXmlReader = Nothing
            l_strField = Nothing
            l_strFromXml = Nothing
            l_strXmlPath = Nothing
            l_strType = Nothing
            If WriteStackTrace = False Then
                WriteStackTrace = True
                ' The invoice section shares code [1009] with the beneficiary section.
                RaiseComException("[1009]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[1009]" & ex.Message)
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Insert data in batch table
    ''' </summary>
    ''' <param name="P_OCmd"></param>
    ''' <param name="p_lngBatchId"></param>
    ''' <param name="p_strXmlFile"></param>
    ''' <param name="p_strXmlAttrib"></param>
    ''' <param name="p_strLevel"></param>
    ''' <remarks></remarks>
    Private Sub m_CreateBatchId(ByRef P_OCmd As ADODB.Command, _
                                ByRef p_lngBatchId As Long, _
                                ByVal p_strXmlFile As String, _
                                ByVal p_strXmlAttrib As String, _
                                ByVal p_strLevel As String, ByVal p_strType As String)

        Dim l_objDate As New DateTime
        Dim l_intIndexOfBegingOriginApp As Integer
        Dim l_intLgOriginApp As Integer
        Dim l_intIndexOfBegingDesc As Integer
        Dim l_intLgDesc As Integer
        Dim l_intIndexOfBegingIDFile As Integer
        Dim l_intLgIDFile As Integer
        Dim l_strRandomed As String = Nothing
        Dim l_strDateTime As String
        Dim l_chgStatus As Char
        Dim l_chgImpType As Char
        Dim l_objRandomNumber As New Random
        Dim l_strIDFile As String = Nothing
        Dim l_rsTmp As ADODB.Recordset = Nothing

        ' The level and import-type checks run before any SQL is built. Each sends an unexpected
        ' value to RaiseComException with a plain message that has no numeric code.
        Try
            'The status is set to 0 (or A) at importation
            'If the level is TRN, the 4 last digit of status are set to 0
            'If the level is RM, the 4 last digit of status are set to 1
            If String.Compare(p_strLevel, "TRN") = 0 Then
                ' TRN gives '0' and RM gives '1'. The character is written unquoted into the
                ' IMPLEVEL column, while the STATUS column always receives the literal 0.
                l_chgStatus = CChar("0")
            ElseIf String.Compare(p_strLevel, "RM") = 0 Then
                l_chgStatus = CChar("1")
            Else
                RaiseComException("The importation level should be TRN or RM.")
            End If

            'ChgImpType=0 if it is an Manual Import, if it is an Auto Import, it is set to 1 
            If String.Compare(Type_Imp, "M") = 0 Then
                ' Type_Imp "M" gives '0' and "A" gives '1'. This character goes into the IMPSOURCE
                ' column, while p_strType goes into IMPTYPE.
                l_chgImpType = CChar("0")
            ElseIf String.Compare(Type_Imp, "A") = 0 Then
                l_chgImpType = CChar("1")
            Else
                RaiseComException("The importation type should be M or A.")
            End If
            'RETRIEVE STATUS ACTION DATE
            l_objDate = DateTime.Now()
            ' The same {ts '...'} escape format as the transfer hidden value, taken from the
            ' current clock. It is both stored as DATE_TIME_CREAT and used as part of the lookup
            ' key below.
            l_strDateTime = l_objDate.ToString("{\t\s \'yyyy-MM-dd HH:mm:ss\'}", DateTimeFormatInfo.InvariantInfo)
            ' A non-negative random number, drawn as in the transfer hidden value. Together with
            ' the timestamp it identifies the new row.
            l_strRandomed = l_objRandomNumber.Next(l_objRandomNumber.GetHashCode And Integer.MaxValue).ToString
            ' p_strXmlAttrib is scanned as text: start just after the first double quote following
            ' the attribute name, and end at the next double quote. For origin_application="AppX"
            ' description="Batch" idfile="F1", this yields "AppX".
            l_intIndexOfBegingOriginApp = p_strXmlAttrib.IndexOf("""", p_strXmlAttrib.IndexOf("origin_application")) + 1
            ' If an attribute name or its closing quote is missing, IndexOf returns -1 and the
            ' following IndexOf or Substring call throws, which ends in the catch with code
            ' [1005].
            l_intLgOriginApp = p_strXmlAttrib.IndexOf("""", l_intIndexOfBegingOriginApp) - l_intIndexOfBegingOriginApp
            l_intIndexOfBegingDesc = p_strXmlAttrib.IndexOf("""", p_strXmlAttrib.IndexOf("description")) + 1
            l_intLgDesc = p_strXmlAttrib.IndexOf("""", l_intIndexOfBegingDesc) - l_intIndexOfBegingDesc
            'get idfile
            l_intIndexOfBegingIDFile = p_strXmlAttrib.IndexOf("""", p_strXmlAttrib.IndexOf("idfile")) + 1
            l_intLgIDFile = p_strXmlAttrib.IndexOf("""", l_intIndexOfBegingIDFile) - l_intIndexOfBegingIDFile
            ' The idfile value is extracted the same way as the other two attributes.
            l_strIDFile = p_strXmlAttrib.Substring(l_intIndexOfBegingIDFile, l_intLgIDFile)
            ' An empty idfile (idfile="") is stored as SQL null; otherwise it is quoted with
            ' single quotes doubled.
            If String.IsNullOrEmpty(l_strIDFile) Then
                l_strIDFile = "null"
            Else
                l_strIDFile = "'" & l_strIDFile.Replace("'", "''") & "'"
            End If
            'INSERT PROCESS
            P_OCmd.CommandText = "INSERT INTO DTSPAYBATCH " & _
             "(FILENAME,APP_ORI,APP_DESC,STATUS,RANDOM,REC_DATE,DATE_TIME_CREAT,VUNAME,IMPLEVEL,IMPSOURCE,IMPTYPE,IDFILE) " & _
             "VALUES ('" & p_strXmlFile.ToString.Replace("'", "''") & "',N'" & p_strXmlAttrib.Substring(l_intIndexOfBegingOriginApp, l_intLgOriginApp).Replace("'", "''") & "',N'" & p_strXmlAttrib.Substring(l_intIndexOfBegingDesc, l_intLgDesc).Replace("'", "''") & "',0," & _
             l_strRandomed & ",{fn now()}," & l_strDateTime.ToString & ",'" & If(User_Name, "").Replace("'", "''") & "'," & l_chgStatus & "," & l_chgImpType & ",'" & If(p_strType, "").Replace("'", "''") & "'," & l_strIDFile & ")"
            ' Text values are written with their single quotes doubled, and the application name
            ' and description use N'' Unicode literals. REC_DATE comes from the database clock
            ' through {fn now()}, while DATE_TIME_CREAT uses the client timestamp built above.
            P_OCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)

            'SELECT BATCH ID
            P_OCmd.CommandText = "select IDBATCH from DTSPAYBATCH where RANDOM = " & l_strRandomed & " AND DATE_TIME_CREAT = " & l_strDateTime.ToString
            ' The new row is found by the same RANDOM and DATE_TIME_CREAT literals used in the
            ' insert. IDBATCH is read from the current row, so if nothing matches, the field read
            ' fails and the catch runs.
            l_rsTmp = P_OCmd.Execute

            'SAVE BATCH ID
            p_lngBatchId = l_rsTmp.Fields("IDBATCH").Value
            'CLOSE ADODB RECORD SET
            l_rsTmp.Close()
            ' The recordset is closed before the command is reused for the status insert.
            l_rsTmp = Nothing

            'INSERT INTO STATUS PAYBATCH
            P_OCmd.CommandText = "INSERT INTO DTSPAYSTATUS_PAYBATCH (IDBATCH,STATUS,STATUS_DATE,STATUS_VUNAME,STATUS_FULLVUNAME) " & _
                      "values (" & p_lngBatchId.ToString & ",0," & l_strDateTime.ToString & ",'" & _
                       If(User_Name, "").Replace("'", "''") & "',N'" & FullUser_Name.Replace("'", "''") & "')"
            ' The initial status row gets status 0 and the same timestamp as the batch creation.
            ' User_Name is null-guarded with If(), but FullUser_Name is used directly.
            P_OCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)
            l_objRandomNumber = Nothing
            l_objDate = Nothing
            l_strRandomed = Nothing
        Catch ex As Exception
            'Avoid to get DataReader which rests open
            FreeDbContext(l_rsTmp, Nothing, Nothing, 0)

            l_objRandomNumber = Nothing
            l_objDate = Nothing
            l_strRandomed = Nothing
            ' By this point l_rsTmp may still be Nothing if the failure happened before the
            ' select; the error is then reported with code [1005].
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[1005]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[1005]" & ex.Message)
            End If
        End Try
    End Sub

#End Region


End Class 'ImplIMP
