Imports System.IO
Imports System.Text
Imports System.Xml.XPath

Namespace DTSSYNCDATA

    ''' <summary>
    ''' Writes the migration procedures of the system tables into the unified tables (script read
    ''' back by ImplAPRUN.RunMigrData, batches separated by "GO" lines): one procedure
    ''' UP_&lt;alias&gt;_MIGR per system table, one INSERT ... SELECT per unified table it feeds; and the
    ''' triggers that keep the unified tables in step with them (ImplAPRUN.RunSyncData).
    ''' </summary>
    Public MustInherit Class ProcWriter

#Region "Variables membres"
        Protected m_strSysTable As String = ""
        Protected m_strProcName As String = ""
#End Region

#Region "Methodes publiques"
        ''' <summary>
        ''' Starts the procedure of the system table p_strSysTable (p_strAlias names it; p_strEvent
        ''' and p_strMask, the event and the column mask it answers, are written as a comment).
        ''' </summary>
        Public Sub ProcHeader(ByVal p_strSysTable As String, ByVal p_strEvent As String, ByRef p_oWriter As StreamWriter, ByVal p_strMask As String, ByVal p_strAlias As String)
            m_strSysTable = p_strSysTable
            m_strProcName = "UP_" & If(String.IsNullOrEmpty(p_strAlias), p_strSysTable, p_strAlias) & "_MIGR"
            m_WriteHeader(p_oWriter, p_strEvent, p_strMask)
        End Sub

        ''' <summary>
        ''' Body from the mapping rows of p_oRs (unified table NAME, ELM_INSERTED: system column,
        ''' ELM_TO_INSERT: unified column, ELM_TO_INSERT_CANINSERT, ELMRULES: formula): for each
        ''' unified table, its insertable columns take the mapped system column, else the formula,
        ''' else NULL.
        ''' </summary>
        Public Sub ProcBodyMigr(ByVal p_strSysTable As String, ByRef p_oRs As ADODB.Recordset, ByRef p_oWriter As StreamWriter, ByVal p_strUniSchema As String, ByVal p_strSysSchema As String)
            Dim l_strTable As String = Nothing
            Dim l_sbCols As New StringBuilder("", 1024)
            Dim l_sbVals As New StringBuilder("", 1024)

            Do While Not p_oRs.EOF
                Dim l_strUniTable As String = m_Str(p_oRs.Fields("NAME").Value)
                If l_strTable IsNot Nothing AndAlso l_strUniTable <> l_strTable Then
                    m_WriteInsert(p_oWriter, p_strUniSchema, l_strTable, l_sbCols.ToString(), l_sbVals.ToString(), p_strSysTable)
                    l_sbCols.Remove(0, l_sbCols.Length) : l_sbVals.Remove(0, l_sbVals.Length)
                End If
                l_strTable = l_strUniTable

                If m_Str(p_oRs.Fields("ELM_TO_INSERT_CANINSERT").Value) <> "0" AndAlso m_Str(p_oRs.Fields("ELM_TO_INSERT").Value) <> "" Then
                    Dim l_strSysCol As String = m_Str(p_oRs.Fields("ELM_INSERTED").Value)
                    Dim l_strRule As String = m_Str(p_oRs.Fields("ELMRULES").Value)
                    If l_sbCols.Length > 0 Then
                        l_sbCols.Append(",") : l_sbVals.Append(",")
                    End If
                    l_sbCols.Append(m_Str(p_oRs.Fields("ELM_TO_INSERT").Value))
                    If l_strSysCol <> "" Then
                        l_sbVals.Append("S.") : l_sbVals.Append(l_strSysCol)
                    ElseIf l_strRule <> "" Then
                        l_sbVals.Append(l_strRule)
                    Else
                        l_sbVals.Append("NULL")
                    End If
                End If
                p_oRs.MoveNext()
            Loop
            If l_strTable IsNot Nothing Then
                m_WriteInsert(p_oWriter, p_strUniSchema, l_strTable, l_sbCols.ToString(), l_sbVals.ToString(), p_strSysTable)
            End If
            p_oRs.Close()
        End Sub

        ''' <summary>
        ''' Body given as is by the treatment node p_strXPath of the map file.
        ''' </summary>
        Public Sub ProcBodyMigr(ByVal p_strXPath As String, ByRef p_oNav As XPathNavigator, ByRef p_oWriter As StreamWriter, ByVal p_strUniSchema As String)
            Dim l_oNode As XPathNavigator = p_oNav.SelectSingleNode(p_strXPath)
            If l_oNode IsNot Nothing Then
                p_oWriter.WriteLine(l_oNode.Value.Replace("$UNISCHEMA$", p_strUniSchema).Trim())
            End If
        End Sub

        ''' <summary>
        ''' The triggers UP_&lt;alias&gt;_INSERT, _UPDATE and _DELETE of the system table p_strSysTable that
        ''' carry its rows into the unified tables of the mapping rows p_aRows (GetRows of unified table
        ''' NAME, ELM_INSERTED, ELM_TO_INSERT, ELM_TO_INSERT_PK, ELM_TO_INSERT_CANINSERT, ELMRULES): an
        ''' insertable column takes the mapped system column, else the formula ($HOLDING$ replaced by
        ''' p_strHolding), else NULL; the unified row of a system row is the one whose key columns
        ''' (ELM_TO_INSERT_PK) hold its mapped values. Each trigger ends with a "GO" line.
        ''' </summary>
        Public Sub SyncTriggers(ByVal p_strSysTable As String, ByVal p_strAlias As String, ByVal p_aRows As Array, ByRef p_oWriter As StreamWriter, ByVal p_strSysSchema As String, ByVal p_strUniSchema As String, ByVal p_strHolding As String)
            m_strSysTable = p_strSysTable
            For Each l_strEvent As String In New String() {"INSERT", "UPDATE", "DELETE"}
                m_strProcName = "UP_" & If(String.IsNullOrEmpty(p_strAlias), p_strSysTable, p_strAlias) & "_" & l_strEvent
                m_WriteTriggerHeader(p_oWriter, l_strEvent, m_Table(p_strSysSchema, p_strSysTable))
                Dim l_iRow As Integer = 0
                Do While l_iRow <= p_aRows.GetUpperBound(1)
                    Dim l_strUniTable As String = m_Str(p_aRows.GetValue(0, l_iRow))
                    Dim l_sbCols As New StringBuilder("", 512), l_sbVals As New StringBuilder("", 512)
                    Dim l_sbSets As New StringBuilder("", 512), l_sbKeys As New StringBuilder("", 256)
                    Do While l_iRow <= p_aRows.GetUpperBound(1) AndAlso m_Str(p_aRows.GetValue(0, l_iRow)) = l_strUniTable
                        Dim l_strSysCol As String = m_Str(p_aRows.GetValue(1, l_iRow))
                        Dim l_strUniCol As String = m_Str(p_aRows.GetValue(2, l_iRow))
                        If l_strSysCol <> "" AndAlso m_Str(p_aRows.GetValue(3, l_iRow)) = "1" Then
                            l_sbKeys.Append(If(l_sbKeys.Length > 0, " AND ", "")).Append(m_Ref("U", l_strUniCol)).Append(" = ").Append(m_Ref(If(l_strEvent = "DELETE", "OLD", "NEW"), l_strSysCol))
                        End If
                        If m_Str(p_aRows.GetValue(4, l_iRow)) <> "0" AndAlso l_strUniCol <> "" Then
                            Dim l_strVal As String = If(l_strSysCol <> "", m_Ref("NEW", l_strSysCol), If(m_Str(p_aRows.GetValue(5, l_iRow)) <> "", m_Str(p_aRows.GetValue(5, l_iRow)).Replace("$HOLDING$", p_strHolding), "NULL"))
                            l_sbCols.Append(If(l_sbCols.Length > 0, ",", "")).Append(l_strUniCol)
                            l_sbVals.Append(If(l_sbVals.Length > 0, ",", "")).Append(l_strVal)
                            If l_strSysCol <> "" Then l_sbSets.Append(If(l_sbSets.Length > 0, ",", "")).Append(m_Ref("U", l_strUniCol)).Append(" = ").Append(l_strVal)
                        End If
                        l_iRow += 1
                    Loop
                    m_WriteSync(p_oWriter, l_strEvent, m_Table(p_strUniSchema, l_strUniTable), l_sbCols.ToString(), l_sbVals.ToString(), l_sbSets.ToString(), l_sbKeys.ToString())
                Loop
                m_WriteFooter(p_oWriter)
                p_oWriter.WriteLine("GO")
            Next
        End Sub

        ''' <summary>
        ''' Ends the procedure and grants its execution to p_strGrantUser.
        ''' </summary>
        Public Sub ProcFooter(ByRef p_oWriter As StreamWriter, ByVal p_strAlias As String, ByVal p_strGrantUser As String)
            m_WriteFooter(p_oWriter)
            p_oWriter.WriteLine("GO")
            If Not String.IsNullOrEmpty(p_strGrantUser) Then
                p_oWriter.WriteLine("GRANT EXECUTE ON " & m_strProcName & " TO " & p_strGrantUser)
                p_oWriter.WriteLine("GO")
            End If
        End Sub
#End Region

#Region "Dialecte"
        Protected MustOverride Sub m_WriteHeader(ByRef p_oWriter As StreamWriter, ByVal p_strEvent As String, ByVal p_strMask As String)
        Protected MustOverride Sub m_WriteFooter(ByRef p_oWriter As StreamWriter)
        Protected MustOverride Sub m_WriteTriggerHeader(ByRef p_oWriter As StreamWriter, ByVal p_strEvent As String, ByVal p_strTable As String)
        ''' <summary>Column p_strCol of the row p_strRow of a trigger (NEW, OLD) or of the unified row (U).</summary>
        Protected MustOverride Function m_Ref(ByVal p_strRow As String, ByVal p_strCol As String) As String
        Protected MustOverride Sub m_WriteSync(ByRef p_oWriter As StreamWriter, ByVal p_strEvent As String, ByVal p_strUniTable As String, ByVal p_strCols As String, ByVal p_strVals As String, ByVal p_strSets As String, ByVal p_strKeys As String)
        ''' <summary>Table p_strTable of the schema p_strSchema (database.owner as the facade gives it).</summary>
        Protected MustOverride Function m_Table(ByVal p_strSchema As String, ByVal p_strTable As String) As String

        Protected Sub m_WriteInsert(ByRef p_oWriter As StreamWriter, ByVal p_strUniSchema As String, ByVal p_strUniTable As String, ByVal p_strCols As String, ByVal p_strVals As String, ByVal p_strSysTable As String)
            If p_strCols = "" Then Return
            p_oWriter.WriteLine("  INSERT INTO " & m_Table(p_strUniSchema, p_strUniTable) & " (" & p_strCols & ")")
            p_oWriter.WriteLine("  SELECT " & p_strVals & " FROM " & p_strSysTable & " S;")
        End Sub

        Protected Shared Function m_Str(ByVal p_objVal As Object) As String
            If p_objVal Is Nothing OrElse IsDBNull(p_objVal) Then Return ""
            Return p_objVal.ToString().Trim()
        End Function
#End Region

    End Class

    ''' <summary>
    ''' Procedures in PL/SQL (Oracle, MariaDB in Oracle mode).
    ''' </summary>
    Public Class Oracle
        Inherits ProcWriter

        Protected Overrides Sub m_WriteHeader(ByRef p_oWriter As StreamWriter, ByVal p_strEvent As String, ByVal p_strMask As String)
            p_oWriter.WriteLine("CREATE OR REPLACE PROCEDURE " & m_strProcName & " AS")
            p_oWriter.WriteLine("  -- " & p_strEvent & " " & p_strMask & " " & m_strSysTable)
            p_oWriter.WriteLine("BEGIN")
        End Sub

        Protected Overrides Sub m_WriteFooter(ByRef p_oWriter As StreamWriter)
            p_oWriter.WriteLine("  NULL;")
            p_oWriter.WriteLine("END;")
        End Sub

        Protected Overrides Sub m_WriteTriggerHeader(ByRef p_oWriter As StreamWriter, ByVal p_strEvent As String, ByVal p_strTable As String)
            p_oWriter.WriteLine("CREATE OR REPLACE TRIGGER " & m_strProcName & " AFTER " & p_strEvent & " ON " & p_strTable & " FOR EACH ROW")
            p_oWriter.WriteLine("BEGIN")
        End Sub

        Protected Overrides Function m_Ref(ByVal p_strRow As String, ByVal p_strCol As String) As String
            Return If(p_strRow = "U", p_strCol, ":" & p_strRow & "." & p_strCol)
        End Function

        Protected Overrides Sub m_WriteSync(ByRef p_oWriter As StreamWriter, ByVal p_strEvent As String, ByVal p_strUniTable As String, ByVal p_strCols As String, ByVal p_strVals As String, ByVal p_strSets As String, ByVal p_strKeys As String)
            If p_strEvent = "INSERT" AndAlso p_strCols <> "" Then
                p_oWriter.WriteLine("  INSERT INTO " & p_strUniTable & " (" & p_strCols & ") VALUES (" & p_strVals & ");")
            ElseIf p_strEvent = "UPDATE" AndAlso p_strSets <> "" AndAlso p_strKeys <> "" Then
                p_oWriter.WriteLine("  UPDATE " & p_strUniTable & " SET " & p_strSets & " WHERE " & p_strKeys.Replace(":NEW.", ":OLD.") & ";")
            ElseIf p_strEvent = "DELETE" AndAlso p_strKeys <> "" Then
                p_oWriter.WriteLine("  DELETE FROM " & p_strUniTable & " WHERE " & p_strKeys & ";")
            End If
        End Sub

        ''' <summary>An Oracle schema is the database part: "PAY".dbo gives "PAY".TABLE.</summary>
        Protected Overrides Function m_Table(ByVal p_strSchema As String, ByVal p_strTable As String) As String
            Return p_strSchema.Substring(0, p_strSchema.IndexOf(".")) & "." & p_strTable
        End Function
    End Class

    ''' <summary>
    ''' Procedures in T-SQL (SQL Server).
    ''' </summary>
    Public Class SqlServer
        Inherits ProcWriter

        Protected Overrides Sub m_WriteHeader(ByRef p_oWriter As StreamWriter, ByVal p_strEvent As String, ByVal p_strMask As String)
            p_oWriter.WriteLine("IF OBJECT_ID('" & m_strProcName & "') IS NOT NULL DROP PROCEDURE " & m_strProcName)
            p_oWriter.WriteLine("GO")
            p_oWriter.WriteLine("CREATE PROCEDURE " & m_strProcName & " AS")
            p_oWriter.WriteLine("  -- " & p_strEvent & " " & p_strMask & " " & m_strSysTable)
            p_oWriter.WriteLine("BEGIN")
        End Sub

        Protected Overrides Sub m_WriteFooter(ByRef p_oWriter As StreamWriter)
            p_oWriter.WriteLine("END")
        End Sub

        Protected Overrides Sub m_WriteTriggerHeader(ByRef p_oWriter As StreamWriter, ByVal p_strEvent As String, ByVal p_strTable As String)
            p_oWriter.WriteLine("IF OBJECT_ID('" & m_strProcName & "') IS NOT NULL DROP TRIGGER " & m_strProcName)
            p_oWriter.WriteLine("GO")
            p_oWriter.WriteLine("CREATE TRIGGER " & m_strProcName & " ON " & p_strTable & " AFTER " & p_strEvent & " AS")
            p_oWriter.WriteLine("BEGIN")
        End Sub

        Protected Overrides Function m_Ref(ByVal p_strRow As String, ByVal p_strCol As String) As String
            Return If(p_strRow = "U", "U.", "S.") & p_strCol
        End Function

        Protected Overrides Sub m_WriteSync(ByRef p_oWriter As StreamWriter, ByVal p_strEvent As String, ByVal p_strUniTable As String, ByVal p_strCols As String, ByVal p_strVals As String, ByVal p_strSets As String, ByVal p_strKeys As String)
            If p_strEvent = "INSERT" AndAlso p_strCols <> "" Then
                p_oWriter.WriteLine("  INSERT INTO " & p_strUniTable & " (" & p_strCols & ") SELECT " & p_strVals & " FROM inserted S")
            ElseIf p_strEvent = "UPDATE" AndAlso p_strSets <> "" AndAlso p_strKeys <> "" Then
                p_oWriter.WriteLine("  UPDATE U SET " & p_strSets.Replace("U.", "") & " FROM " & p_strUniTable & " U, inserted S WHERE " & p_strKeys)
            ElseIf p_strEvent = "DELETE" AndAlso p_strKeys <> "" Then
                p_oWriter.WriteLine("  DELETE U FROM " & p_strUniTable & " U, deleted S WHERE " & p_strKeys)
            End If
        End Sub

        Protected Overrides Function m_Table(ByVal p_strSchema As String, ByVal p_strTable As String) As String
            Return p_strSchema & "." & p_strTable
        End Function
    End Class

End Namespace
