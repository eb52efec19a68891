' Reads two per-entity settings from DTSPAYGESTION_REGLE, looked up by Entity_Name, and caches
' each in a field where the value 2 means it has not been read yet. Each method queries only while
' its cache holds 2 and otherwise answers from the cache. Errors are re-raised as COM exceptions
' tagged 14007 or 14010, with the stack trace added only for the first failure that
' WriteStackTrace allows.
Option Strict Off
Option Explicit On

Imports ADODB
Imports DTSCOMMONPAY

Partial Public Class ImplIMP
	Inherits BASE

#Region "=== PRIVATE ==="
    Private Function m_GetGestRule(ByRef p_oCmd As Command) As Integer
        Dim oRs As Recordset = Nothing
        Dim sins As New System.Text.StringBuilder("", 512)
        ' A missing row returns this 1, the same value the cache is given below.
        m_GetGestRule = 1
        Try
            ' Any cached value other than 2 is returned without touching the database.
            If m_IsAskedBenefModeGest = 2 Then
                ' Require read new value
                sins.Append("select VALIDTIERS from DTSPAYGESTION_REGLE where VPNAME='")
                ' Doubling quotes keeps the name inside the SQL literal, so A'B becomes A''B.
                sins.Append(Replace(Entity_Name, "'", "''"))
                sins.Append("'")
                p_oCmd.CommandText = sins.ToString
                oRs = p_oCmd.Execute()
                If Not oRs.EOF Then
                    ' A stored VALIDTIERS of 2 leaves the cache at 2, so the next call queries
                    ' again.
                    m_IsAskedBenefModeGest = oRs.Fields("VALIDTIERS").Value
                    m_GetGestRule = oRs.Fields("VALIDTIERS").Value
                Else
                    m_IsAskedBenefModeGest = 1
                End If
            Else
                ' Return cached info
                m_GetGestRule = m_IsAskedBenefModeGest
            End If
        Catch Ex As Exception
            If WriteStackTrace = False Then
                ' Setting the flag before raising means later failures carry only the message.
                WriteStackTrace = True
                RaiseComException("[14007]" & Ex.Message & "<!--" & Ex.StackTrace & "-->")
            Else
                RaiseComException("[14007]" & Ex.Message)
            End If
        Finally
            sins = Nothing
            ' Runs on every path, so the recordset is released even after a failure.
            FreeDbContext(oRs, Nothing, Nothing, 0)
        End Try
    End Function
    Private Function m_GetModeStrict(ByRef p_oCmd As Command) As Boolean
        Dim oRs As Recordset = Nothing
        Dim sins As New System.Text.StringBuilder("", 512)
        m_GetModeStrict = False
        Try
            If m_IsAskedBenefModeStrict = 2 Then
                ' Require read new value
                sins.Append("select MODSTRICT from DTSPAYGESTION_REGLE where VPNAME='")
                sins.Append(Replace(Entity_Name, "'", "''"))
                sins.Append("'")
                p_oCmd.CommandText = sins.ToString
                oRs = p_oCmd.Execute()
                If Not oRs.EOF Then
                    m_IsAskedBenefModeStrict = oRs.Fields("MODSTRICT").Value
                    ' Only exactly 1 gives True, so 0 or 2 return False while the cache keeps the
                    ' raw value.
                    If CInt(oRs.Fields("MODSTRICT").Value) = 1 Then
                        m_GetModeStrict = True
                    End If
                Else
                    ' Caching 0 makes later calls return False without another query.
                    m_IsAskedBenefModeStrict = 0
                End If
            Else
                If m_IsAskedBenefModeStrict = 1 Then
                    m_GetModeStrict = True
                End If
            End If
        Catch Ex As Exception
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[14010]" & Ex.Message & "<!--" & Ex.StackTrace & "-->")
            Else
                RaiseComException("[14010]" & Ex.Message)
            End If
        Finally
            sins = Nothing
            FreeDbContext(oRs, Nothing, Nothing, 0)
        End Try
    End Function
#End Region

End Class
