''' <summary>
''' Loads an ordered list of MyRPRegle rules for one schema from the database and then runs them in
''' rank order. LoadFromDatabase must succeed first: it reads the schema's VIR_TYPE and label, sizes
''' m_Regles and loads each rule, passing that VIR_TYPE on. DoIt then runs each rule with a
''' connection, a batch id and a name, stops at the first failure and copies that rule's error text
''' into m_strError.
''' </summary>
Public Class MyRPSchema
    Public m_Regles() As MyRPRegle
    ''' <summary>
    ''' Upper index of m_Regles, not a count: -1 means no rules, and 3 rules give 2.
    ''' </summary>
    Public m_iRegles As Integer
    ''' <summary>
    ''' Set to -1 when no schema row was found.
    ''' </summary>
    Public m_VirType As Integer
    Public m_SchemaLibelle As String
    Public m_strError As String
    Public Function DoIt(ByRef p_objConn As ADODB.Connection, ByVal p_iIDBATCH As Integer, ByVal p_strVPNAme As String) As Boolean
        Dim i As Integer
        ' With m_iRegles at -1 the loop does not run and DoIt returns True.
        For i = 0 To m_iRegles
            If m_Regles(i).DoIt(p_objConn, p_iIDBATCH, p_strVPNAme) = False Then
                m_strError = m_Regles(i).m_strError
                DoIt = False
                Exit Function
            End If
        Next i
        DoIt = True
    End Function
    Public Function LoadFromDatabase(ByRef p_objConn As ADODB.Connection, ByVal p_iIDSCH As Integer, ByVal p_Dns_Type as Integer) As Boolean
        Dim objRecordset As ADODB.Recordset
        Dim objCmd As ADODB.Command
        Dim strSQL As String
        Dim iCnt As Integer
        Dim i As Integer
        Dim iIDREG As Integer
        Dim iREGTYPE As Integer

        objCmd = New ADODB.Command
        Try
            objCmd.ActiveConnection = p_objConn
            ' The left join keeps the schema row when it has no rules, so cnt comes back as 0
            ' instead of the row vanishing.
            strSQL = "select RP_SCHEMA.VIR_TYPE,RP_SCHEMA.LIBELLE,count(RP_SCHEMA_REGLE.IDREG) as cnt from RP_SCHEMA left outer join RP_SCHEMA_REGLE on " & _
            "RP_SCHEMA_REGLE.IDSCH=" & p_iIDSCH & _
             " where RP_SCHEMA.IDSCH=" & p_iIDSCH & _
             " group by RP_SCHEMA.VIR_TYPE,RP_SCHEMA.LIBELLE"

            objCmd.CommandText = strSQL
            objRecordset = objCmd.Execute()
            If objRecordset.EOF = False Then
                iCnt = objRecordset.Fields("cnt").Value
                m_VirType = objRecordset.Fields("VIR_TYPE").Value
                m_SchemaLibelle = objRecordset.Fields("LIBELLE").Value
            Else
                iCnt = 0
                m_VirType = -1
                m_SchemaLibelle = ""
            End If
            objRecordset.Close()
            objRecordset = Nothing
            m_iRegles = -1
            If iCnt > 0 Then
                ' E.g. cnt 3 gives m_iRegles 2 and array slots 0 to 2, filled in the RANK order of
                ' the next query.
                m_iRegles = iCnt - 1
                ReDim Preserve m_Regles(m_iRegles)
                i = 0
                strSQL = "select IDREG,REG_TYPE from RP_SCHEMA_REGLE where IDSCH=" & p_iIDSCH & " order by RANK"
                objCmd.CommandText = strSQL
                objRecordset = objCmd.Execute()
                While objRecordset.EOF = False
                    iIDREG = objRecordset.Fields("IDREG").Value
                    iREGTYPE = objRecordset.Fields("REG_TYPE").Value
                    ' Each rule is built with the DSN type passed in, and on load it gets the
                    ' schema's VIR_TYPE read above.
                    m_Regles(i) = New MyRPRegle(p_Dns_Type)
                    ' After a rule load failure, m_iRegles already holds the full upper index
                    ' while later slots are unfilled, so DoIt must not run after a False result.
                    If m_Regles(i).LoadFromDatabase(p_objConn, m_VirType, iIDREG, iREGTYPE) = False Then
                        objRecordset.Close()
                        objRecordset = Nothing
                        LoadFromDatabase = False
                        Exit Function
                    End If
                    i = i + 1
                    objRecordset.MoveNext()
                End While
                objRecordset.Close()
                objRecordset = Nothing
            End If
            If Not objCmd Is Nothing Then
                objCmd = Nothing
            End If
            If Not objRecordset Is Nothing Then
                objRecordset = Nothing
            End If
        Catch ex As Exception
            ' Any exception, including one from a rule's load, ends here with False, and
            ' m_strError is left unchanged.
            If Not objCmd Is Nothing Then
                objCmd = Nothing
            End If
            If Not objRecordset Is Nothing Then
                If objRecordset.State = ADODB.ObjectStateEnum.adStateOpen Then
                    objRecordset.Close()
                End If
                objRecordset = Nothing
            End If
            LoadFromDatabase = False
            Exit Function
        End Try
        LoadFromDatabase = True
    End Function
End Class
