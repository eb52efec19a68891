' These functions look up per-entity payment rules and mandate identifiers through an ADODB
' command supplied by the caller, overwriting its CommandText on each query. m_GetGestRule and
' m_GetModeStrict query the DTSPAYGESTION_REGLE row for Entity_Name only while their cached field
' holds 2. They then store the result in that field, so later calls answer without a query.
' m_GetMtecMdteId finds a mandate's IDMANDAT from its reference, entity and IDICS.
Option Strict Off
Option Explicit On


Partial Public Class ImplIMP
    Inherits ZALDALIN.BASE

#Region "Manage IP NOT PAYMENT Private procedure"

    ''' <summary>
    ''' Returns PAYMENTMERGETIERS unless the VALIDTIERS column supplies a value or the cached
    ''' m_IsAskedBenefModeGest is already set.
    ''' </summary>
    Private Function m_GetGestRule(ByRef p_oCmd As ADODB.Command) As Integer
        m_GetGestRule = PAYMENTMERGETIERS     ' Action par defaut je prends le tiers payeur par defaut.
        Dim l_oRs As ADODB.Recordset = Nothing
        Dim l_sSql As New System.Text.StringBuilder("", 512)
        Try
            If (m_IsAskedBenefModeGest = 2) Then
                l_sSql.Append("select VALIDTIERS from DTSPAYGESTION_REGLE where VPNAME='")
                ' Doubling single quotes keeps the entity name inside the SQL literal, so A'B is
                ' sent as A''B.
                l_sSql.Append(Replace(Entity_Name, "'", "''"))
                l_sSql.Append("'")
                p_oCmd.CommandText = l_sSql.ToString
                l_oRs = p_oCmd.Execute
                If Not l_oRs.EOF Then
                    ' The database value replaces the 2 marker; a stored 2 would make the next
                    ' call query again.
                    m_IsAskedBenefModeGest = CInt(l_oRs.Fields("VALIDTIERS").Value)
                    m_GetGestRule = CInt(l_oRs.Fields("VALIDTIERS").Value)
                Else
                    ' With no row, the first call still returns the default, while the cache
                    ' records MUCORESPONSE_YES for later calls.
                    m_IsAskedBenefModeGest = MUCORESPONSE_YES
                End If
            Else
                m_GetGestRule = m_IsAskedBenefModeGest
            End If
        Catch ex As Exception
            ' The stack trace is appended inside an HTML comment only on the first failure,
            ' because WriteStackTrace is then set for the remaining calls.
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[14007]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[14007]" & ex.Message)
            End If
        Finally
            l_sSql = Nothing
            ' Runs in Finally, so the recordset is released whether or not the query failed.
            FreeDbContext(l_oRs, Nothing, Nothing, 0)
        End Try
    End Function

    Private Function m_GetModeStrict(ByRef p_oCmd As ADODB.Command) As Boolean
        m_GetModeStrict = False
        Dim l_oRs As ADODB.Recordset = Nothing
        Dim l_sSql As New System.Text.StringBuilder("", 512)
        Try
            If (m_IsAskedBenefModeStrict = 2) Then ' Need checks into DB.
                l_sSql.Append("select MODSTRICT from DTSPAYGESTION_REGLE where VPNAME='")
                l_sSql.Append(Replace(Entity_Name, "'", "''"))
                l_sSql.Append("'")
                p_oCmd.CommandText = l_sSql.ToString
                l_oRs = p_oCmd.Execute
                If Not l_oRs.EOF Then
                    m_IsAskedBenefModeStrict = CInt(l_oRs.Fields("MODSTRICT").Value)
                    ' Only MUCORESPONSE_YES gives True; any other stored value gives False.
                    If CInt(l_oRs.Fields("MODSTRICT").Value) = MUCORESPONSE_YES Then
                        m_GetModeStrict = True
                    End If
                Else
                    ' With no row, the NO answer is cached, so later calls return False without a
                    ' query.
                    m_IsAskedBenefModeStrict = MUCORESPONSE_NO
                End If
            ElseIf (m_IsAskedBenefModeStrict = MUCORESPONSE_YES) Then
                m_GetModeStrict = True
            End If
        Catch ex As Exception
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[14010]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[14010]" & ex.Message)
            End If
        Finally
            l_sSql = Nothing
            FreeDbContext(l_oRs, Nothing, Nothing, 0)
        End Try
    End Function

    ''' <summary>
    ''' Returns "0" when no mandate matches; the hashtable must contain the keys "KEY/REFERENCE" and
    ''' "IDICS".
    ''' </summary>
    Private Function m_GetMtecMdteId(ByRef p_oHashMandatValue As Hashtable,
                                     ByRef p_oCmd As ADODB.Command) As String
        m_GetMtecMdteId = "0"
        Dim l_sSql = New System.Text.StringBuilder("", 1024)
        Dim l_oRs As ADODB.Recordset = Nothing

        l_sSql.Append("SELECT MDTMASTER.IDMANDAT from MDTMASTER ")
        l_sSql.Append(" where MDTMASTER.REFERENCE = N'")
        ' An empty reference is replaced by a fixed marker text rather than matching rows whose
        ' REFERENCE is empty; the N prefix makes the literal Unicode.
        l_sSql.Append(If(String.IsNullOrEmpty(p_oHashMandatValue("KEY/REFERENCE").ToString),
                         "$$IT IS A NEW MANDATE$$",
                         p_oHashMandatValue("KEY/REFERENCE").ToString.Replace("'", "''").Trim))
        l_sSql.Append("' and MDTMASTER.VPNAME = '")
        l_sSql.Append(Replace(Entity_Name, "'", "''"))
        l_sSql.Append("' and MDTMASTER.IDICS = ")
        ' Invariant culture keeps a dot separator, so 12.5 stays "12.5" even under a comma-decimal
        ' culture.
        l_sSql.Append(Convert.ToDecimal(p_oHashMandatValue("IDICS"), System.Globalization.CultureInfo.InvariantCulture).ToString(System.Globalization.CultureInfo.InvariantCulture))
        p_oCmd.CommandText = l_sSql.ToString
        ' The SQL text has already been copied into CommandText, so the builder can be emptied.
        l_sSql.Remove(0, l_sSql.Length)
        l_oRs = p_oCmd.Execute
        ' Migration mantis 3078 - Le resultat de cette requete SQL doit etre "exact"
        ' Sinon l'imputation prend le premier IDMANDAT et peut etre incorrecte
        ' Cas ou il y a plusieurs version du meme mandat avec ou sans I/J ou E/J par exemple
        ' La clause " and MDTMASTER.IDICS = " + p_oHashMandatValue("IDICS")
        ' Permet de retourner un resultat unique.
        If Not l_oRs.EOF Then
            m_GetMtecMdteId = l_oRs.Fields("IDMANDAT").Value.ToString
        End If
        l_oRs.Close()
        l_oRs = Nothing
        l_sSql = Nothing
    End Function

#End Region

End Class
