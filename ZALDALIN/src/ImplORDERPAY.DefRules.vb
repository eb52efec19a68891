Imports Microsoft.Win32
Imports ADODB
Imports System.Text
Imports System.Xml.XPath
Imports SevenZip
Imports DTSSYNCDATA

Public Class ImplORDERPAY
    Inherits BASE

#Region "Private Methods"

    '+--------------------------------------------------------------------------+
    '| Insere une règle de type 1 seule                                         |
    '+--------------------------------------------------------------------------+
    Private Sub m_insertDefRuleType1(ByRef p_oCmd As Command, ByRef p_objValues As REQUESTDATA, _
                                      ByVal p_lngIdCat As Long)

        Dim l_cmd As StringBuilder

        l_cmd = New StringBuilder("", 512)

        Try

            Dim l_str_ArrayApplicant As String()
            Dim l_str_ArrayCurrency As String()
            Dim l_csy As Integer
            Dim l_appl As Integer

            l_str_ArrayApplicant = p_objValues.Item("applicant").ToString.Split(CChar(";"))
            l_str_ArrayCurrency = p_objValues.Item("currency").ToString.Split(CChar(";"))

            For l_appl = 0 To l_str_ArrayApplicant.GetLength(0) - 1
                For l_csy = 0 To l_str_ArrayCurrency.GetLength(0) - 1

                    l_cmd.Append("delete from ORDERPAYDEF WHERE ")
                    l_cmd.Append("IDCAT = ")
                    l_cmd.Append(p_lngIdCat.ToString())
                    l_cmd.Append(" AND ")
                    l_cmd.Append("APPLICANT = N'")
                    l_cmd.Append(l_str_ArrayApplicant(l_appl).Replace("'", "''"))
                    l_cmd.Append("' AND ")
                    l_cmd.Append("CURRENCY = N'")
                    l_cmd.Append(l_str_ArrayCurrency(l_csy).Replace("'", "''"))
                    l_cmd.Append("' AND TYPE = 1")

                    'éxécution
                    p_oCmd.CommandText = l_cmd.ToString
                    l_cmd.Remove(0, l_cmd.Length)
                    p_oCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)


                    l_cmd.Append("INSERT INTO ORDERPAYDEF (IDCAT,APPLICANT,CURRENCY,IDCATCORRESP,TYPE) values (")

                    l_cmd.Append(p_lngIdCat.ToString())
                    l_cmd.Append(",N'")
                    l_cmd.Append(l_str_ArrayApplicant(l_appl).Replace("'", "''"))
                    l_cmd.Append("',N'")
                    l_cmd.Append(l_str_ArrayCurrency(l_csy).Replace("'", "''"))
                    l_cmd.Append("',")
                    l_cmd.Append(CLng(p_objValues.Item("cattrans").ToString()).ToString())
                    l_cmd.Append(",1)")

                    p_oCmd.CommandText = l_cmd.ToString
                    l_cmd.Remove(0, l_cmd.Length)
                    p_oCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)

                Next l_csy
            Next l_appl

            l_cmd = Nothing

        Catch ex As Exception
            l_cmd = Nothing
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[16005]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[16005]" & ex.Message)
            End If

        End Try

    End Sub


    '+--------------------------------------------------------------------------+
    '| Insere une règle de type 2 seule                                         |
    '+--------------------------------------------------------------------------+
    Private Sub m_insertDefRuleType2(ByRef p_oCmd As Command, ByRef p_objValues As REQUESTDATA, _
                                      ByVal p_lngIdCat As Long)

        Dim l_cmd As StringBuilder

        l_cmd = New StringBuilder("", 512)
        Try

            Dim l_str_ArrayApplicant As String()
            Dim l_str_ArrayCountry As String()
            Dim l_country As Integer
            Dim l_appl As Integer

            l_str_ArrayApplicant = p_objValues.Item("applicant").ToString.Split(CChar(";"))

            l_str_ArrayCountry = p_objValues.Item("country").ToString.Split(CChar(";"))

            For l_appl = 0 To l_str_ArrayApplicant.GetLength(0) - 1
                For l_country = 0 To l_str_ArrayCountry.GetLength(0) - 1

                    l_cmd.Append("delete from ORDERPAYDEF WHERE ")
                    l_cmd.Append("IDCAT = ")
                    l_cmd.Append(p_lngIdCat.ToString())
                    l_cmd.Append(" AND ")
                    l_cmd.Append("APPLICANT = N'")
                    l_cmd.Append(l_str_ArrayApplicant(l_appl).Replace("'", "''"))
                    l_cmd.Append("' AND ")
                    l_cmd.Append("BKPAYEE = N'")
                    l_cmd.Append(l_str_ArrayCountry(l_country).Replace("'", "''"))
                    l_cmd.Append("' AND TYPE = 2")

                    'éxécution
                    p_oCmd.CommandText = l_cmd.ToString
                    l_cmd.Remove(0, l_cmd.Length)
                    p_oCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)

                    l_cmd.Append("INSERT INTO ORDERPAYDEF (IDCAT,APPLICANT,BKPAYEE,IDCATCORRESP,TYPE) values (")

                    l_cmd.Append(p_lngIdCat.ToString())
                    l_cmd.Append(",N'")
                    l_cmd.Append(l_str_ArrayApplicant(l_appl).Replace("'", "''"))
                    l_cmd.Append("',N'")
                    l_cmd.Append(l_str_ArrayCountry(l_country).Replace("'", "''"))
                    l_cmd.Append("',")
                    l_cmd.Append(CLng(p_objValues.Item("cattrans").ToString()).ToString())
                    l_cmd.Append(",2)")

                    p_oCmd.CommandText = l_cmd.ToString
                    l_cmd.Remove(0, l_cmd.Length)
                    p_oCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)

                Next l_country
            Next l_appl

            l_cmd = Nothing

        Catch ex As Exception
            l_cmd = Nothing
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[16006]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[16006]" & ex.Message)
            End If


        End Try

    End Sub


    '+--------------------------------------------------------------------------+
    '| Insere une règle de type 3 seule                                         |
    '+--------------------------------------------------------------------------+
    Private Sub m_insertDefRuleType3(ByRef p_oCmd As Command, ByRef p_objValues As REQUESTDATA, _
                                      ByVal p_lngIdCat As Long)

        Dim l_cmd As StringBuilder

        l_cmd = New StringBuilder("", 512)

        Try

            Dim l_str_ArrayApplicant As String()
            Dim l_str_ArrayCurrency As String()
            Dim l_str_ArrayCountry As String()
            Dim l_country As Integer
            Dim l_csy As Integer
            Dim l_appl As Integer

            l_str_ArrayApplicant = p_objValues.Item("applicant").ToString.Split(CChar(";"))
            l_str_ArrayCurrency = p_objValues.Item("currency").ToString.Split(CChar(";"))

            l_str_ArrayCountry = p_objValues.Item("country").ToString.Split(CChar(";"))

            For l_appl = 0 To l_str_ArrayApplicant.GetLength(0) - 1
                For l_csy = 0 To l_str_ArrayCurrency.GetLength(0) - 1
                    For l_country = 0 To l_str_ArrayCountry.GetLength(0) - 1

                        l_cmd.Append("delete from ORDERPAYDEF WHERE ")
                        l_cmd.Append("IDCAT = ")
                        l_cmd.Append(p_lngIdCat.ToString())
                        l_cmd.Append(" AND ")
                        l_cmd.Append("APPLICANT = N'")
                        l_cmd.Append(l_str_ArrayApplicant(l_appl).Replace("'", "''"))
                        l_cmd.Append("' AND ")
                        l_cmd.Append("CURRENCY = N'")
                        l_cmd.Append(l_str_ArrayCurrency(l_csy).Replace("'", "''"))
                        l_cmd.Append("' AND ")
                        l_cmd.Append("BKPAYEE = N'")
                        l_cmd.Append(l_str_ArrayCountry(l_country).Replace("'", "''"))
                        l_cmd.Append("' AND TYPE = 3")

                        'éxécution
                        p_oCmd.CommandText = l_cmd.ToString
                        l_cmd.Remove(0, l_cmd.Length)
                        p_oCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)


                        l_cmd.Append("INSERT INTO ORDERPAYDEF (IDCAT,APPLICANT,CURRENCY,BKPAYEE,IDCATCORRESP,TYPE) values (")

                        l_cmd.Append(p_lngIdCat.ToString())
                        l_cmd.Append(",N'")
                        l_cmd.Append(l_str_ArrayApplicant(l_appl).Replace("'", "''"))
                        l_cmd.Append("',N'")
                        l_cmd.Append(l_str_ArrayCurrency(l_csy).Replace("'", "''"))
                        l_cmd.Append("',N'")
                        l_cmd.Append(l_str_ArrayCountry(l_country).Replace("'", "''"))
                        l_cmd.Append("',")
                        l_cmd.Append(CLng(p_objValues.Item("cattrans").ToString()).ToString())
                        l_cmd.Append(",3)")

                        p_oCmd.CommandText = l_cmd.ToString
                        l_cmd.Remove(0, l_cmd.Length)
                        p_oCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)

                    Next l_country
                Next l_csy
            Next l_appl

            l_cmd = Nothing

        Catch ex As Exception
            l_cmd = Nothing
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[16007]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[16007]" & ex.Message)
            End If
        End Try

    End Sub

    '+--------------------------------------------------------------------------+
    '| Insere une règle de type 4 seule                                         |
    '+--------------------------------------------------------------------------+
    Private Sub m_insertDefRuleType4(ByRef p_oCmd As Command, ByRef p_objValues As REQUESTDATA, _
                                      ByVal p_lngIdCat As Long)

        Dim l_cmd As StringBuilder

        l_cmd = New StringBuilder("", 512)


        Try

            Dim l_str_ArrayApplicant As String()
            Dim l_appl As Integer


            l_str_ArrayApplicant = p_objValues.Item("applicant").ToString.Split(CChar(";"))
            For l_appl = 0 To l_str_ArrayApplicant.GetLength(0) - 1

                l_cmd.Append("delete from ORDERPAYDEF WHERE ")
                l_cmd.Append("IDCAT = ")
                l_cmd.Append(p_lngIdCat.ToString())
                l_cmd.Append(" AND ")
                l_cmd.Append("APPLICANT = N'")
                l_cmd.Append(l_str_ArrayApplicant(l_appl).Replace("'", "''"))
                l_cmd.Append("' AND TYPE = 4")

                'éxécution
                p_oCmd.CommandText = l_cmd.ToString
                l_cmd.Remove(0, l_cmd.Length)
                p_oCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)


                l_cmd.Append("INSERT INTO ORDERPAYDEF (IDCAT,APPLICANT,IDCATCORRESP,TYPE) values (")

                l_cmd.Append(p_lngIdCat.ToString())
                l_cmd.Append(",N'")
                l_cmd.Append(l_str_ArrayApplicant(l_appl).Replace("'", "''"))
                l_cmd.Append("',")
                l_cmd.Append(CLng(p_objValues.Item("cattrans").ToString()).ToString())

                l_cmd.Append(",4)")

                p_oCmd.CommandText = l_cmd.ToString
                l_cmd.Remove(0, l_cmd.Length)
                p_oCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)

            Next l_appl

            l_cmd = Nothing
        Catch ex As Exception
            l_cmd = Nothing
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[16008]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[16008]" & ex.Message)
            End If
        End Try

    End Sub

    '+--------------------------------------------------------------------------+
    '| Retourne l'IDCAT en fonction de son libellé                              |
    '+--------------------------------------------------------------------------+
    Private Function m_GetIdCat(ByRef p_oCmd As Command, ByVal p_strLibCat As String) As Long

        Dim l_cmd As StringBuilder
        Dim l_lngIdCat As Long
        Dim l_oRec As Recordset

        l_cmd = New StringBuilder("", 256)

        l_lngIdCat = 0
        l_oRec = Nothing
        m_GetIdCat = 0

        Try

            l_cmd.Append("select IDCAT from CAT_TRANS_PAY where VPNAME = '")
            l_cmd.Append(Entity_Name)
            l_cmd.Append("'")
            l_cmd.Append(" AND LIBELLE = N'")
            l_cmd.Append(p_strLibCat.Replace("'", "''"))
            l_cmd.Append("'")

            p_oCmd.CommandText = l_cmd.ToString()
            l_oRec = p_oCmd.Execute()

            If Not l_oRec.EOF Then
                l_lngIdCat = CLng(l_oRec.Fields("IDCAT").Value)
            End If

            l_cmd = Nothing

            FreeDbContext(l_oRec, Nothing, Nothing, 0)

            Return l_lngIdCat

        Catch ex As Exception
            l_cmd = Nothing
            FreeDbContext(l_oRec, Nothing, Nothing, 0)
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[16009]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[16009]" & ex.Message)
            End If
        End Try
    End Function

    '+--------------------------------------------------------------------------+
    '| Retourne le nom de colonne s'il est valide                               |
    '+--------------------------------------------------------------------------+
    Private Function m_CheckColName(ByVal p_strName As String) As String
        If Not System.Text.RegularExpressions.Regex.IsMatch(p_strName, "^\w+$") Then
            Throw New ArgumentException("Invalid column name: " & p_strName)
        End If
        Return p_strName
    End Function


#End Region

#Region "Implémentation"

    ' Création de la règle
    Public Sub ImplCreaDefRule(ByRef p_objValues As REQUESTDATA, ByVal p_strDefType As String)

        ' --> objet database access
        Dim l_oConn As Connection
        Dim l_oCmd As Command
        Dim l_lngIdCat As Long

        Dim l_lngNumTransac As Integer
        l_lngNumTransac = 0

        l_lngIdCat = 0

        l_oConn = New Connection
        l_oCmd = New Command

        Try

            InitCommand(l_oCmd, True)
            l_oConn.CursorLocation = CursorLocationEnum.adUseClient
            l_oConn.Open(Dsn_Fi)
            InitConnection(l_oConn)
            l_oCmd.ActiveConnection = l_oConn

            l_lngNumTransac = l_oConn.BeginTrans

            l_lngIdCat = m_GetIdCat(l_oCmd, p_objValues.Item("libcat").ToString)

            If String.Compare(p_strDefType, "1") = 0 Then
                m_insertDefRuleType1(l_oCmd, p_objValues, l_lngIdCat)
            ElseIf String.Compare(p_strDefType, "2") = 0 Then
                m_insertDefRuleType2(l_oCmd, p_objValues, l_lngIdCat)
            ElseIf String.Compare(p_strDefType, "3") = 0 Then
                m_insertDefRuleType3(l_oCmd, p_objValues, l_lngIdCat)
            ElseIf String.Compare(p_strDefType, "4") = 0 Then
                m_insertDefRuleType4(l_oCmd, p_objValues, l_lngIdCat)
            End If

            l_oConn.CommitTrans()

            l_oCmd = Nothing

            l_oConn.Close()
            l_oConn = Nothing

        Catch ex As Exception
            FreeDbContext(Nothing, l_oCmd, l_oConn, l_lngNumTransac)
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[16004]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[16004]" & ex.Message)
            End If
        End Try

    End Sub

    ' Modification de la règle
    Public Function ImplMdfValDefRule(ByRef p_objValues As REQUESTDATA, _
                                      ByVal p_lngIdDef As Long) As Boolean

        Dim l_oConn As Connection
        Dim l_oCmd As Command
        Dim l_cmd As StringBuilder
        Dim l_objKey As Object
        Dim l_strValue As String

        ImplMdfValDefRule = False

        l_oConn = New Connection
        l_oCmd = New Command

        l_cmd = New StringBuilder("", 512)


        Try
            InitCommand(l_oCmd, True)

            l_oConn.CursorLocation = CursorLocationEnum.adUseClient
            l_oConn.Open(Dsn_Fi)
            InitConnection(l_oConn)

            l_oCmd.ActiveConnection = l_oConn

            l_cmd.Append("UPDATE ORDERPAY SET ")

            ' Parcours de la collection
            For Each l_objKey In p_objValues.Keys

                Dim l_arrDon() As String

                l_arrDon = l_objKey.ToString.Split(CChar(" "))

                If String.Compare(l_arrDon(1), "(s)") = 0 Then

                    If l_cmd.Length > "UPDATE ORDERPAY SET ".Length Then l_cmd.Append(",")
                    l_cmd.Append(m_CheckColName(l_arrDon(0)))
                    l_cmd.Append("=N'")

                    l_strValue = p_objValues.Item(l_objKey).ToString()

                    l_cmd.Append(l_strValue.Replace("'", "''"))

                    l_cmd.Append("'")
                ElseIf String.Compare(l_arrDon(1), "(i)") = 0 Then
                    If l_cmd.Length > "UPDATE ORDERPAY SET ".Length Then l_cmd.Append(",")
                    l_cmd.Append(m_CheckColName(l_arrDon(0)))
                    l_cmd.Append("=")

                    l_strValue = p_objValues.Item(l_objKey).ToString()

                    l_cmd.Append(CLng(l_strValue).ToString())
                End If
            Next

            l_cmd.Append(" WHERE IDDEF = ")
            l_cmd.Append(p_lngIdDef.ToString())

            l_oCmd.CommandText = l_cmd.ToString()
            l_oCmd.Execute()

            l_oCmd.CommandText = l_cmd.ToString()
            l_oCmd.Execute()

            l_oCmd = Nothing

            l_oConn.Close()
            l_oConn = Nothing


            l_cmd = Nothing

            ImplMdfValDefRule = True

        Catch ex As Exception
            l_cmd = Nothing
            FreeDbContext(Nothing, l_oCmd, l_oConn, 0)
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[16003]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[16003]" & ex.Message)
            End If
        End Try

    End Function


    ' Suppression de la règle
    Public Sub ImplDelDefRule(ByRef p_objValues As REQUESTDATA)

        Dim l_cmd As StringBuilder
        Dim l_nbRef As String
        Dim l_nbRefRmv As String
        Dim l_nbRefAll As String
        Dim l_nbRefRq As String
        Dim l_strIDDEFs As StringBuilder
        Dim l_strIDDEFsArray As String()
        Dim l_oConn As Connection
        Dim l_oCmd As Command
        Dim l_lngIdCat As Long
        Dim l_lngNumTransac As Integer
        Dim l_indexArray As Integer
        Dim l_Pos As Integer

        l_nbRef = ""
        l_nbRefRmv = ""
        l_nbRefAll = ""
        l_nbRefRq = ""
        l_strIDDEFs = New StringBuilder("", 2048)
        l_strIDDEFsArray = Nothing
        l_cmd = New StringBuilder("", 1024)

        l_oConn = New Connection
        l_oCmd = New Command
        l_lngNumTransac = 0


        Try
            InitCommand(l_oCmd, True)

            l_oConn.CursorLocation = CursorLocationEnum.adUseClient
            l_oConn.Open(Dsn_Fi)
            InitConnection(l_oConn)

            l_oCmd.ActiveConnection = l_oConn

            l_lngIdCat = m_GetIdCat(l_oCmd, p_objValues.Item("libcat").ToString)

            If Not p_objValues.Item("NB_REF") Is Nothing Then
                l_nbRef = p_objValues.Item("NB_REF").ToString()
            End If
            If Not p_objValues.Item("NB_REF_RMV") Is Nothing Then
                l_nbRefRmv = p_objValues.Item("NB_REF_RMV").ToString()
            End If
            If Not p_objValues.Item("NB_REF_ALL") Is Nothing Then
                l_nbRefAll = p_objValues.Item("NB_REF_ALL").ToString()
            End If
            If Not p_objValues.Item("NB_REF_RQ") Is Nothing Then
                l_nbRefRq = Base64ToTxt(p_objValues.Item("NB_REF_RQ").ToString())
            End If

            goAsyncMode(l_nbRefAll, l_nbRefRq, l_nbRefRmv, l_nbRef, l_strIDDEFs, l_strIDDEFsArray, l_oCmd, "ORDERPAYDEF", "ORDERPAYDEF.IDDEF", "", False)

            l_lngNumTransac = l_oConn.BeginTrans

            If String.Compare(l_nbRefAll, "ALL") = 0 Then
                If Not String.IsNullOrEmpty(l_nbRefRq) Then
                    l_cmd.Append("DELETE FROM ORDERPAYDEF ")
                    l_cmd.Append(" WHERE ORDERPAYDEF.IDDEF in (")
                    l_cmd.Append(l_nbRefRq)
                    l_cmd.Append(") AND ORDERPAYDEF.TYPE = ")
                    l_cmd.Append(CLng(p_objValues.Item("trule").ToString()).ToString())
                    l_cmd.Append(" AND ORDERPAYDEF.IDCAT = ")
                    l_cmd.Append(l_lngIdCat)

                    If l_strIDDEFs.Length <> 0 Then
                        l_cmd.Append(" and ORDERPAYDEF.IDDEF not in (")
                        l_cmd.Append(l_strIDDEFs.ToString())
                        l_cmd.Append(")")
                    End If

                    l_cmd.Append(" AND ORDERPAYDEF.APPLICANT NOT IN (SELECT ORDERPAYACCESS.VPNAME FROM ORDERPAYACCESS WHERE ORDERPAYACCESS.IDCAT=")
                    l_cmd.Append(l_lngIdCat)
                    l_cmd.Append(")")

                    l_oCmd.CommandText = l_cmd.ToString()
                    l_oCmd.Execute()
                End If
            Else
                For l_indexArray = 1 To l_strIDDEFsArray.GetLength(0) - 1
                    l_Pos = l_strIDDEFsArray(l_indexArray).IndexOf("="c)
                    If l_strIDDEFs.Length = 0 Then
                        l_strIDDEFs.Append(l_strIDDEFsArray(l_indexArray).Substring(l_Pos + 1, (l_strIDDEFsArray(l_indexArray).Length - 1) - l_Pos))
                    Else
                        l_strIDDEFs.Append(",")
                        l_strIDDEFs.Append(l_strIDDEFsArray(l_indexArray).Substring(l_Pos + 1, (l_strIDDEFsArray(l_indexArray).Length - 1) - l_Pos))
                    End If
                    If l_strIDDEFs.Length > 2500 OrElse l_indexArray = l_strIDDEFsArray.GetLength(0) - 1 Then
                        l_cmd.Append(" DELETE FROM ORDERPAYDEF WHERE ORDERPAYDEF.IDDEF in (")
                        l_cmd.Append(l_strIDDEFs.ToString())
                        l_cmd.Append(") ")
                        l_cmd.Append(" AND ORDERPAYDEF.TYPE = ")
                        l_cmd.Append(CLng(p_objValues.Item("trule").ToString()).ToString())
                        l_cmd.Append(" AND ORDERPAYDEF.IDCAT = ")
                        l_cmd.Append(l_lngIdCat)
                        l_cmd.Append(" AND ORDERPAYDEF.APPLICANT NOT IN (SELECT ORDERPAYACCESS.VPNAME FROM ORDERPAYACCESS WHERE ORDERPAYACCESS.IDCAT=")
                        l_cmd.Append(l_lngIdCat)
                        l_cmd.Append(")")

                        l_oCmd.CommandText = l_cmd.ToString()
                        l_cmd.Remove(0, l_cmd.Length)
                        l_oCmd.Execute()
                        l_strIDDEFs.Remove(0, l_strIDDEFs.Length)

                    End If
                Next l_indexArray
            End If

            l_oConn.CommitTrans()
            l_oCmd = Nothing
            l_oConn.Close()
            l_oConn = Nothing

            l_cmd = Nothing
            l_strIDDEFs = Nothing

        Catch ex As Exception
            l_cmd = Nothing
            l_strIDDEFs = Nothing

            FreeDbContext(Nothing, l_oCmd, l_oConn, l_lngNumTransac)
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[16010]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[16010]" & ex.Message)
            End If
        End Try

    End Sub

#End Region

End Class
