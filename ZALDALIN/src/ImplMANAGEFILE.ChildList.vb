Imports System.Runtime.InteropServices
Imports System.Data.SqlClient
Imports DTSCOMMONPAY.MANAGEFILE
Imports System.Xml
Imports ADODB
Imports System.Globalization

Public Class ImplMANAGEFILE
    Inherits BASE

    Public Sub ChildList(ByRef p_iCount As Integer, ByRef p_oListChildFile As List(Of ChildFile), p_oChildFileParams As ChildFileParams, p_strParentFileId As String)
        Dim l_Cnx As ADODB.Connection = New ADODB.Connection
        Dim l_Cmd As ADODB.Command = New ADODB.Command
        Dim l_Rs As ADODB.Recordset = New ADODB.Recordset
        Dim l_Where As String = "WHERE DTSAFBANKFILE.FILE_ID_CHILDOF = ? AND DTSAFBANKFILE.STATUS in (102,104,105,106,107)"
        Dim l_SortedColumn As String = ""
        Dim l_Select As String = ""
        Dim l_SqlCount As String = ""

        Try
            '-----------
            'Open CNX
            '-----------
            l_Cnx.CursorLocation = CursorLocationEnum.adUseClient
            l_Cnx.Open(Dsn_Fi)
            l_Cmd.ActiveConnection = l_Cnx

            '------------------
            'Set Sort Columns
            '------------------
            Dim l_SortOrder As String = If(String.Equals(Trim(p_oChildFileParams.sortOrder), "DESC", StringComparison.OrdinalIgnoreCase), "DESC", "ASC")
            'Sort
            If p_oChildFileParams.sortedColumn = "ID" Then
                l_SortedColumn = "DTSAFBANKFILE.FILE_ID " & l_SortOrder
            ElseIf p_oChildFileParams.sortedColumn = "NBRTRN" Then
                l_SortedColumn = "(SELECT COUNT(*) FROM DTSAFBANKFILECP,DTSAFBANKFILEREJ WHERE DTSAFBANKFILECP.HPNUM = DTSAFBANKFILEREJ.HPNUM AND DTSAFBANKFILECP.POSITION = DTSAFBANKFILEREJ.POSITION AND DTSAFBANKFILE.FILE_ID = DTSAFBANKFILEREJ.REJ_FILE_ID AND DTSAFBANKFILECP.FILE_ID = DTSAFBANKFILE.FILE_ID_CHILDOF) " & l_SortOrder
            ElseIf p_oChildFileParams.sortedColumn = "STATUS" Then
                l_SortedColumn = "DTSAFBANKFILE.STATUS " & l_SortOrder
            Else
                l_SortedColumn = "DTSAFBANKFILE.DATECREA " & l_SortOrder
            End If

            '--------------
            'Set Where Col
            '--------------
            If Not p_oChildFileParams.filter Is Nothing Then
                If Not String.IsNullOrEmpty(p_oChildFileParams.filter.where) Then
                    l_Where &= p_oChildFileParams.filter.where
                End If
                If Not p_oChildFileParams.filter.searchpayor Is Nothing Then
                    l_Where &= String.Format("AND EXISTS (SELECT DTSAFBANKFILECP.DEBTOR_NAME FROM DTSAFBANKFILECP,DTSAFBANKFILEREJ WHERE DTSAFBANKFILECP.HPNUM = DTSAFBANKFILEREJ.HPNUM AND DTSAFBANKFILECP.POSITION = DTSAFBANKFILEREJ.POSITION AND DTSAFBANKFILE.FILE_ID = DTSAFBANKFILEREJ.REJ_FILE_ID AND DTSAFBANKFILECP.DEBTOR_NAME like '%{0}%' AND DTSAFBANKFILECP.FILE_ID = DTSAFBANKFILE.FILE_ID_CHILDOF)", p_oChildFileParams.filter.searchpayor.Replace("'", "''"))
                End If
                If Not p_oChildFileParams.filter.searchaccount Is Nothing Then
                    l_Where &= String.Format("AND EXISTS (SELECT DTSAFBANKFILECP.CTL_CPTDEBIT FROM DTSAFBANKFILECP,DTSAFBANKFILEREJ WHERE DTSAFBANKFILECP.HPNUM = DTSAFBANKFILEREJ.HPNUM AND DTSAFBANKFILECP.POSITION = DTSAFBANKFILEREJ.POSITION AND DTSAFBANKFILE.FILE_ID = DTSAFBANKFILEREJ.REJ_FILE_ID AND DTSAFBANKFILECP.CTL_CPTDEBIT like '%{0}%' AND DTSAFBANKFILECP.FILE_ID = DTSAFBANKFILE.FILE_ID_CHILDOF)", p_oChildFileParams.filter.searchaccount.Replace("'", "''"))
                End If
                If Not p_oChildFileParams.filter.searchexecdatefrom Is Nothing Then
                    l_Where &= "AND EXISTS (SELECT DTSAFBANKFILECP.CTL_EXEC_DATE FROM DTSAFBANKFILECP,DTSAFBANKFILEREJ WHERE DTSAFBANKFILECP.HPNUM = DTSAFBANKFILEREJ.HPNUM AND DTSAFBANKFILECP.POSITION = DTSAFBANKFILEREJ.POSITION AND DTSAFBANKFILE.FILE_ID = DTSAFBANKFILEREJ.REJ_FILE_ID AND DTSAFBANKFILECP.CTL_EXEC_DATE >= {ts '" & p_oChildFileParams.filter.searchexecdatefrom.Replace("'", "''") & " 00:00:00'}  AND DTSAFBANKFILECP.FILE_ID = DTSAFBANKFILE.FILE_ID_CHILDOF)"
                End If
                If Not p_oChildFileParams.filter.searchexecdateto Is Nothing Then
                    l_Where &= "AND EXISTS (SELECT DTSAFBANKFILECP.CTL_EXEC_DATE FROM DTSAFBANKFILECP,DTSAFBANKFILEREJ WHERE DTSAFBANKFILECP.HPNUM = DTSAFBANKFILEREJ.HPNUM AND DTSAFBANKFILECP.POSITION = DTSAFBANKFILEREJ.POSITION AND DTSAFBANKFILE.FILE_ID = DTSAFBANKFILEREJ.REJ_FILE_ID AND DTSAFBANKFILECP.CTL_EXEC_DATE <= {ts '" & p_oChildFileParams.filter.searchexecdateto.Replace("'", "''") & " 00:00:00'}  AND DTSAFBANKFILECP.FILE_ID = DTSAFBANKFILE.FILE_ID_CHILDOF)"
                End If
            End If

            '-------------
            'Get count
            '-------------
            l_SqlCount = "SELECT COUNT(*) AS CNT FROM DTSAFBANKFILE " & l_Where
            l_Cmd.Parameters.Append(l_Cmd.CreateParameter("FILE_ID", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, 37, p_strParentFileId))
            l_Cmd.CommandText = l_SqlCount
            l_Rs = l_Cmd.Execute()
            If Not l_Rs.EOF Then
                p_iCount = CInt(l_Rs.Fields("CNT").Value)
            End If
            l_Rs.Close()
            l_Rs = Nothing
            For l_Idx As Integer = l_Cmd.Parameters.Count - 1 To 0 Step -1
                l_Cmd.Parameters.Delete(l_Idx)
            Next

            '----------------------------
            'Get result set for display
            '----------------------------
            If Dsn_FiType = 1 Then
                l_Select = "SELECT ROW_NUMBER() OVER(ORDER BY " & l_SortedColumn & ") SQLROWNUM,DTSAFBANKFILE.FILE_ID,DTSAFBANKFILE.DATECREA,DTSAFBANKFILE.STATUS,DTSAFBANKFILE.FMTFORMAT,
                       (STUFF((SELECT N'$sep$' + DTSAFBANKFILECP.DEBTOR_NAME FROM DTSAFBANKFILECP,DTSAFBANKFILEREJ WHERE DTSAFBANKFILECP.HPNUM = DTSAFBANKFILEREJ.HPNUM AND DTSAFBANKFILECP.POSITION = DTSAFBANKFILEREJ.POSITION AND DTSAFBANKFILE.FILE_ID = DTSAFBANKFILEREJ.REJ_FILE_ID AND DTSAFBANKFILECP.FILE_ID = DTSAFBANKFILE.FILE_ID_CHILDOF GROUP BY DTSAFBANKFILECP.DEBTOR_NAME FOR XML PATH(''), TYPE).value('.', 'NVARCHAR(MAX)'), 1, 5, '')) AS PAYORLST,
                       (STUFF((SELECT N'$sep$' + LTRIM(DTSAFBANKFILECP.CTL_CPTDEBIT) FROM DTSAFBANKFILECP,DTSAFBANKFILEREJ WHERE DTSAFBANKFILECP.HPNUM = DTSAFBANKFILEREJ.HPNUM AND DTSAFBANKFILECP.POSITION = DTSAFBANKFILEREJ.POSITION AND DTSAFBANKFILE.FILE_ID = DTSAFBANKFILEREJ.REJ_FILE_ID AND DTSAFBANKFILECP.FILE_ID = DTSAFBANKFILE.FILE_ID_CHILDOF GROUP BY DTSAFBANKFILECP.CTL_CPTDEBIT FOR XML PATH('')), 1, 5, '')) AS CPTELST,
                       (STUFF((SELECT N'$sep$' + CONVERT(NVARCHAR(8),DTSAFBANKFILECP.CTL_EXEC_DATE,112) FROM DTSAFBANKFILECP,DTSAFBANKFILEREJ WHERE DTSAFBANKFILECP.HPNUM = DTSAFBANKFILEREJ.HPNUM AND DTSAFBANKFILECP.POSITION = DTSAFBANKFILEREJ.POSITION AND DTSAFBANKFILE.FILE_ID = DTSAFBANKFILEREJ.REJ_FILE_ID AND DTSAFBANKFILECP.FILE_ID = DTSAFBANKFILE.FILE_ID_CHILDOF GROUP BY DTSAFBANKFILECP.CTL_EXEC_DATE FOR XML PATH('')), 1, 5, '')) AS EXECDATELST,
                       (STUFF((SELECT N'$sep$' + CAST(SUM(DTSAFBANKFILECP.CTL_MONTANT)  AS nvarchar) + ' ' + DTSAFBANKFILECP.CTL_DEVISE FROM DTSAFBANKFILECP,DTSAFBANKFILEREJ WHERE DTSAFBANKFILECP.HPNUM = DTSAFBANKFILEREJ.HPNUM AND DTSAFBANKFILECP.POSITION = DTSAFBANKFILEREJ.POSITION AND DTSAFBANKFILE.FILE_ID = DTSAFBANKFILEREJ.REJ_FILE_ID AND DTSAFBANKFILECP.FILE_ID = DTSAFBANKFILE.FILE_ID_CHILDOF GROUP BY DTSAFBANKFILECP.CTL_DEVISE FOR XML PATH('')), 1, 5, '')) AS AMOUNTLST,
                       (SELECT COUNT(*) FROM DTSAFBANKFILECP,DTSAFBANKFILEREJ WHERE DTSAFBANKFILECP.HPNUM = DTSAFBANKFILEREJ.HPNUM AND DTSAFBANKFILECP.POSITION = DTSAFBANKFILEREJ.POSITION AND DTSAFBANKFILE.FILE_ID = DTSAFBANKFILEREJ.REJ_FILE_ID AND DTSAFBANKFILECP.FILE_ID = DTSAFBANKFILE.FILE_ID_CHILDOF) AS NBRTRN,
                       (SELECT COUNT(*) FROM DTSAFBANKFILECP,DTSAFBANKFILEREJ WHERE DTSAFBANKFILECP.CTL_URGENT = 1 AND DTSAFBANKFILECP.HPNUM = DTSAFBANKFILEREJ.HPNUM AND DTSAFBANKFILECP.POSITION = DTSAFBANKFILEREJ.POSITION AND DTSAFBANKFILE.FILE_ID = DTSAFBANKFILEREJ.REJ_FILE_ID AND DTSAFBANKFILECP.FILE_ID = DTSAFBANKFILE.FILE_ID_CHILDOF) AS URGENTYES,
                       (SELECT COUNT(*) FROM DTSAFBANKFILECP,DTSAFBANKFILEREJ WHERE DTSAFBANKFILECP.CTL_URGENT = 0 AND DTSAFBANKFILECP.HPNUM = DTSAFBANKFILEREJ.HPNUM AND DTSAFBANKFILECP.POSITION = DTSAFBANKFILEREJ.POSITION AND DTSAFBANKFILE.FILE_ID = DTSAFBANKFILEREJ.REJ_FILE_ID AND DTSAFBANKFILECP.FILE_ID = DTSAFBANKFILE.FILE_ID_CHILDOF) AS URGENTNO
                       FROM DTSAFBANKFILE " & l_Where
            Else
                l_Select = "SELECT ROW_NUMBER() OVER(ORDER BY " & l_SortedColumn & ") SQLROWNUM,DTSAFBANKFILE.FILE_ID,DTSAFBANKFILE.DATECREA,DTSAFBANKFILE.STATUS,DTSAFBANKFILE.FMTFORMAT,
                       (SELECT LISTAGG(TAB1.DEBTOR_NAME,N'$sep$') FROM (SELECT DTSAFBANKFILECP.DEBTOR_NAME FROM DTSAFBANKFILECP,DTSAFBANKFILEREJ WHERE DTSAFBANKFILECP.HPNUM = DTSAFBANKFILEREJ.HPNUM AND DTSAFBANKFILECP.POSITION = DTSAFBANKFILEREJ.POSITION AND DTSAFBANKFILE.FILE_ID = DTSAFBANKFILEREJ.REJ_FILE_ID AND DTSAFBANKFILECP.FILE_ID = DTSAFBANKFILE.FILE_ID_CHILDOF GROUP BY DTSAFBANKFILECP.DEBTOR_NAME) TAB1) AS PAYORLST,
                       (SELECT LISTAGG(TAB2.CTL_CPTDEBIT,N'$sep$') FROM (SELECT LTRIM(DTSAFBANKFILECP.CTL_CPTDEBIT) AS CTL_CPTDEBIT FROM DTSAFBANKFILECP,DTSAFBANKFILEREJ WHERE DTSAFBANKFILECP.HPNUM = DTSAFBANKFILEREJ.HPNUM AND DTSAFBANKFILECP.POSITION = DTSAFBANKFILEREJ.POSITION AND DTSAFBANKFILE.FILE_ID = DTSAFBANKFILEREJ.REJ_FILE_ID AND DTSAFBANKFILECP.FILE_ID = DTSAFBANKFILE.FILE_ID_CHILDOF GROUP BY DTSAFBANKFILECP.CTL_CPTDEBIT) TAB2) AS CPTELST,
                       (SELECT LISTAGG(TAB3.CTL_EXEC_DATE,N'$sep$') FROM (SELECT to_char(DTSAFBANKFILECP.CTL_EXEC_DATE,'YYYYMMDD') AS CTL_EXEC_DATE FROM DTSAFBANKFILECP,DTSAFBANKFILEREJ WHERE DTSAFBANKFILECP.HPNUM = DTSAFBANKFILEREJ.HPNUM AND DTSAFBANKFILECP.POSITION = DTSAFBANKFILEREJ.POSITION AND DTSAFBANKFILE.FILE_ID = DTSAFBANKFILEREJ.REJ_FILE_ID AND DTSAFBANKFILECP.FILE_ID = DTSAFBANKFILE.FILE_ID_CHILDOF GROUP BY DTSAFBANKFILECP.CTL_EXEC_DATE) TAB3) AS EXECDATELST,
                       (SELECT LISTAGG(TAB4.AMOUNTCUR,N'$sep$') FROM (SELECT CAST(SUM(DTSAFBANKFILECP.CTL_MONTANT) AS nvarchar2(25)) || ' ' || DTSAFBANKFILECP.CTL_DEVISE AS AMOUNTCUR FROM DTSAFBANKFILECP,DTSAFBANKFILEREJ WHERE DTSAFBANKFILECP.HPNUM = DTSAFBANKFILEREJ.HPNUM AND DTSAFBANKFILECP.POSITION = DTSAFBANKFILEREJ.POSITION AND DTSAFBANKFILE.FILE_ID = DTSAFBANKFILEREJ.REJ_FILE_ID AND DTSAFBANKFILECP.FILE_ID = DTSAFBANKFILE.FILE_ID_CHILDOF GROUP BY DTSAFBANKFILECP.CTL_DEVISE) TAB4) AS AMOUNTLST,
                       (SELECT COUNT(*) FROM DTSAFBANKFILECP,DTSAFBANKFILEREJ WHERE DTSAFBANKFILECP.HPNUM = DTSAFBANKFILEREJ.HPNUM AND DTSAFBANKFILECP.POSITION = DTSAFBANKFILEREJ.POSITION AND DTSAFBANKFILE.FILE_ID = DTSAFBANKFILEREJ.REJ_FILE_ID AND DTSAFBANKFILECP.FILE_ID = DTSAFBANKFILE.FILE_ID_CHILDOF) AS NBRTRN,
                       (SELECT COUNT(*) FROM DTSAFBANKFILECP,DTSAFBANKFILEREJ WHERE DTSAFBANKFILECP.CTL_URGENT = 1 AND DTSAFBANKFILECP.HPNUM = DTSAFBANKFILEREJ.HPNUM AND DTSAFBANKFILECP.POSITION = DTSAFBANKFILEREJ.POSITION AND DTSAFBANKFILE.FILE_ID = DTSAFBANKFILEREJ.REJ_FILE_ID AND DTSAFBANKFILECP.FILE_ID = DTSAFBANKFILE.FILE_ID_CHILDOF) AS URGENTYES,
                       (SELECT COUNT(*) FROM DTSAFBANKFILECP,DTSAFBANKFILEREJ WHERE DTSAFBANKFILECP.CTL_URGENT = 0 AND DTSAFBANKFILECP.HPNUM = DTSAFBANKFILEREJ.HPNUM AND DTSAFBANKFILECP.POSITION = DTSAFBANKFILEREJ.POSITION AND DTSAFBANKFILE.FILE_ID = DTSAFBANKFILEREJ.REJ_FILE_ID AND DTSAFBANKFILECP.FILE_ID = DTSAFBANKFILE.FILE_ID_CHILDOF) AS URGENTNO
                       From DTSAFBANKFILE " & l_Where
            End If
            l_Cmd.CommandText = "SELECT * FROM (" & l_Select & ") TAB WHERE TAB.SQLROWNUM BETWEEN " & ((p_oChildFileParams.currentPage - 1) * p_oChildFileParams.pageSize + 1).ToString() & " AND " & (p_oChildFileParams.currentPage * p_oChildFileParams.pageSize).ToString() & " ORDER BY TAB.SQLROWNUM"
            l_Cmd.Parameters.Append(l_Cmd.CreateParameter("FILE_ID", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, 37, p_strParentFileId))
            l_Rs = l_Cmd.Execute()
            While Not l_Rs.EOF
                Dim l_ChildFile As ChildFile = New ChildFile()
                l_ChildFile.fileid = l_Rs.Fields("FILE_ID").Value.ToString().TrimEnd()
                l_ChildFile.datecrea = CDate(l_Rs.Fields("DATECREA").Value).ToString("yyyy/MM/dd HH:mm:ss", CultureInfo.InvariantCulture)
                l_ChildFile.status = CInt(l_Rs.Fields("STATUS").Value)

                l_ChildFile.payorlst = New List(Of String)
                If l_Rs.Fields("PAYORLST").Value IsNot DBNull.Value Then
                    Dim l_PayorArray As String() = l_Rs.Fields("PAYORLST").Value.ToString().Split(New String() {"$sep$"}, StringSplitOptions.None)
                    For l_iCnt As Integer = 0 To l_PayorArray.Length - 1
                        l_ChildFile.payorlst.Add(l_PayorArray(l_iCnt))
                    Next
                End If

                l_ChildFile.cptelst = New List(Of String)
                If l_Rs.Fields("CPTELST").Value IsNot DBNull.Value Then
                    Dim l_CpteArray As String() = l_Rs.Fields("CPTELST").Value.ToString().Split(New String() {"$sep$"}, StringSplitOptions.None)
                    For l_iCnt As Integer = 0 To l_CpteArray.Length - 1
                        l_ChildFile.cptelst.Add(l_CpteArray(l_iCnt))
                    Next
                End If

                l_ChildFile.execdatelst = New List(Of String)
                If l_Rs.Fields("EXECDATELST").Value IsNot DBNull.Value Then
                    Dim l_ExecDateArray As String() = l_Rs.Fields("EXECDATELST").Value.ToString().Split(New String() {"$sep$"}, StringSplitOptions.None)
                    For l_iCnt As Integer = 0 To l_ExecDateArray.Length - 1
                        l_ChildFile.execdatelst.Add(l_ExecDateArray(l_iCnt))
                    Next
                End If

                l_ChildFile.amountlst = New List(Of String)
                If l_Rs.Fields("AMOUNTLST").Value IsNot DBNull.Value Then
                    Dim l_AmountArray As String() = l_Rs.Fields("AMOUNTLST").Value.ToString().Split(New String() {"$sep$"}, StringSplitOptions.None)
                    For l_iCnt As Integer = 0 To l_AmountArray.Length - 1
                        l_ChildFile.amountlst.Add(l_AmountArray(l_iCnt))
                    Next
                End If

                l_ChildFile.nbrtrn = CLng(l_Rs.Fields("NBRTRN").Value)
                l_ChildFile.urgentyes = CLng(l_Rs.Fields("URGENTYES").Value)
                l_ChildFile.urgentno = CLng(l_Rs.Fields("URGENTNO").Value)
                l_ChildFile.format = l_Rs.Fields("FMTFORMAT").Value.ToString()
                p_oListChildFile.Add(l_ChildFile)
                l_Rs.MoveNext()
            End While
            l_Rs.Close()
            l_Rs = Nothing
            For l_Idx As Integer = l_Cmd.Parameters.Count - 1 To 0 Step -1
                l_Cmd.Parameters.Delete(l_Idx)
            Next
            l_Cmd = Nothing
            l_Cnx.Close()
            l_Cnx = Nothing
        Catch ex As Exception
            FreeDbContext(l_Rs, l_Cmd, l_Cnx, 0)
            Throw ex
        End Try
    End Sub
    Public Sub DelLinkFile(p_strFileId As String)
        Dim l_Cnx As ADODB.Connection = New ADODB.Connection
        Dim l_Cmd As ADODB.Command = New ADODB.Command
        Dim l_NbRows As Object = Nothing
        Dim l_iTransac As Integer = 0
        Try
            '-----------
            'Open CNX
            '-----------
            l_Cnx.CursorLocation = CursorLocationEnum.adUseClient
            l_Cnx.Open(Dsn_Fi)
            l_Cmd.ActiveConnection = l_Cnx
            '--------------------------
            'Begin transaction
            '--------------------------
            l_iTransac = l_Cnx.BeginTrans()
            '-----------------------
            'Delete link file
            '-----------------------
            l_Cmd.CommandText = "DELETE FROM DTSAFBANKFILEREJ WHERE DTSAFBANKFILEREJ.REJ_FILE_ID = ?"
            l_Cmd.Parameters.Append(l_Cmd.CreateParameter("REJ_FILE_ID", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, 37, p_strFileId))
            l_Cmd.Execute(l_NbRows, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
            l_Cmd.Parameters.Delete("REJ_FILE_ID")
            If CInt(l_NbRows.ToString()) = 0 Then
                Call RaiseComException("Link File [" & p_strFileId & "] empty.")
            End If
            '----------------------------------
            'Update file status remove
            '----------------------------------
            l_Cmd.CommandText = "UPDATE DTSAFBANKFILE SET STATUS =
                                    CASE 
                                        WHEN (SELECT COUNT(*) FROM DTSAFBANKFILEREJ WHERE FILE_ID = (SELECT FILE_ID_CHILDOF FROM DTSAFBANKFILE WHERE FILE_ID = ?)) > 0 THEN 
                                            12
                                        ELSE 
                                            11
                                    END, STATUS_DATE = {fn now()}, STATUS_USER_CODE = ?, STATUS_CAUSE = NULL  
                                  WHERE FILE_ID = (SELECT FILE_ID_CHILDOF FROM DTSAFBANKFILE WHERE FILE_ID = ?)"
            l_Cmd.Parameters.Append(l_Cmd.CreateParameter("CASE_FILE_ID", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, 37, p_strFileId))
            l_Cmd.Parameters.Append(l_Cmd.CreateParameter("STATUS_USER_CODE", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, Math.Max(1, Len(User_Name)), If(User_Name, "")))
            l_Cmd.Parameters.Append(l_Cmd.CreateParameter("WHERE_FILE_ID", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, 37, p_strFileId))
            l_Cmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
            l_Cmd.Parameters.Delete("WHERE_FILE_ID")
            l_Cmd.Parameters.Delete("STATUS_USER_CODE")
            l_Cmd.Parameters.Delete("CASE_FILE_ID")
            '--------------------------
            'Delete Child file
            '--------------------------
            l_Cmd.CommandText = "DELETE FROM DTSAFBANKFILE WHERE DTSAFBANKFILE.FILE_ID = ? AND DTSAFBANKFILE.STATUS = 102 AND DTSAFBANKFILE.FILE_ID_CHILDOF IS NOT NULL"
            l_Cmd.Parameters.Append(l_Cmd.CreateParameter("FILE_ID", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, 37, p_strFileId))
            l_Cmd.Execute(l_NbRows, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
            l_Cmd.Parameters.Delete("FILE_ID")
            If CInt(l_NbRows.ToString()) = 0 Then
                Call RaiseComException("Link File [" & p_strFileId & "] cannot be deleted (status should be 102)")
            End If
            '--------------------------
            'Commit transaction
            '--------------------------
            l_Cmd = Nothing
            l_Cnx.CommitTrans()
            '----------
            'Close CNX
            '----------
            l_Cnx.Close()
            l_Cnx = Nothing
        Catch ex As Exception
            FreeDbContext(Nothing, l_Cmd, l_Cnx, l_iTransac)
            Throw ex
        End Try
    End Sub
End Class
