Imports System.IO
Imports System.Text
Imports System.Xml.XPath

Namespace DTSSYNCDATA

    ''' <summary>
    ''' Writes the migration procedures of the system tables into the unified tables (script read
    ''' back by ImplAPRUN.RunMigrData, batches separated by "GO" lines): one procedure
    ''' MIGR_&lt;alias&gt; per system table, one INSERT ... SELECT per unified table it feeds.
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
            m_strProcName = "MIGR_" & If(String.IsNullOrEmpty(p_strAlias), p_strSysTable, p_strAlias)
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

        Protected Sub m_WriteInsert(ByRef p_oWriter As StreamWriter, ByVal p_strUniSchema As String, ByVal p_strUniTable As String, ByVal p_strCols As String, ByVal p_strVals As String, ByVal p_strSysTable As String)
            If p_strCols = "" Then Return
            p_oWriter.WriteLine("  INSERT INTO " & p_strUniSchema & "." & p_strUniTable & " (" & p_strCols & ")")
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
    End Class

End Namespace
