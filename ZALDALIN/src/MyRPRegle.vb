' Applies one distribution rule to the payment rows in the VT_TEMP work table. A row is eligible
' while it still has STATUS 12 and sits on a transition account; it gets a new ACCT_FROM, and a
' new BANKEMET where its issuing bank allows it, and is moved to STATUS 666 with REPARTI=1.
' LoadFromDatabase must run first: it records the rule type and payment type and loads the rule's
' affectations in order, and DoIt then dispatches on the rule type to one DoPar method. Seven
' methods walk the affectations and issue two UPDATE statements each, while DoParPool and
' DoParQuotas read objective targets and assign rows one at a time, largest converted amount
' first. The three amount-based methods first check that a reference currency and exchange rates
' exist, returning False with m_strError set when they do not; database failures are rethrown as
' ApplicationException with a bracketed numeric code.
Option Strict Off
Option Explicit On
Imports ADODB


''' <summary>
''' All state is in public fields, so a caller can also set them directly. DoIt reads m_RegleType,
''' m_VirType and the affectation fields, and the affectation-driven methods need m_Affectations to
''' hold entries 0 through m_iAffectations.
''' </summary>
Public Class MyRPRegle

    ''' <summary>
    ''' Working copy of one pool account row used only inside DoParPool. l_fAmountRef starts as the
    ''' account's remaining target in the reference currency and drops by each transfer assigned to
    ''' it, so it can fall below zero.
    ''' </summary>
    Public Class PoolItemCalcul
        ''' <summary>
        ''' Remaining amount this pool account may still receive. For example, a target of 1100 with
        ''' 300 already routed starts at 800, and after a 600 transfer is assigned it is 200.
        ''' </summary>
        Public l_fAmountRef As Double
        Public l_strPayeur As String
        Public l_strBanque As String
        Public l_strCpte As String
    End Class

    ''' <summary>
    ''' Working copy of one quota row used only inside DoParQuotas, holding the payer/bank/account
    ''' key and what is left to reach.
    ''' </summary>
    Public Class QuotaItemCalcul
        ''' <summary>
        ''' Copied from EXPRESSION. When it is 0, each matching transfer subtracts 1 from
        ''' l_fToReach; any other value subtracts the transfer's converted amount.
        ''' </summary>
        Public l_iType As Integer
        ''' <summary>
        ''' Starts positive, because the loading query keeps only rows whose difference is above
        ''' zero. It is then reduced first by rows already moved and then by new assignments.
        ''' </summary>
        Public l_fToReach As Double
        Public l_strPayeur As String
        Public l_strBanque As String
        Public l_strCpte As String
    End Class

    ''' <summary>
    ''' Affectations in the order LoadFromDatabase read them. The order matters because a row
    ''' claimed by an earlier affectation leaves STATUS 12 and is no longer seen by later ones.
    ''' </summary>
    Public m_Affectations() As MyRPRegleAffectation
    ''' <summary>
    ''' Index of the last valid entry in m_Affectations, not a count. It is -1 when the rule has no
    ''' affectations, so the loops For 0 To m_iAffectations run zero times.
    ''' </summary>
    Public m_iAffectations As Integer
    ''' <summary>
    ''' Compared with VIR_TYPE in every affectation update. When it is 6, the payer test uses the
    ''' PAYE column instead of PAYEUR.
    ''' </summary>
    Public m_VirType As Integer
    ''' <summary>
    ''' Chooses the strategy in DoIt (1 to 9) and the secondary sort columns in LoadFromDatabase.
    ''' </summary>
    Public m_RegleType As Integer
    ''' <summary>
    ''' Its only effect is the work-table name returned by VT_TEMP.
    ''' </summary>
    Public m_Dsn_FiType As Integer
    ''' <summary>
    ''' Set only through SetError, when a DoPar method returns False on a validation failure.
    ''' Nothing in this class clears it, so a caller should read it right after a False result.
    ''' </summary>
    Public m_strError As String

    ''' <summary>
    ''' Only stores the table-naming flag. The rule itself is loaded later by LoadFromDatabase.
    ''' </summary>
    Public Sub New(ByRef Dsn_FiType As Integer)
        m_Dsn_FiType = Dsn_FiType
    End Sub

    ''' <summary>
    ''' Every statement in the class gets the work-table name from here. With 1 it returns
    ''' "#VT_TEMP", a temporary-table name in SQL Server; otherwise it returns the plain name.
    ''' Appending "2" gives the self-join alias, e.g. "#VT_TEMP2".
    ''' </summary>
    Public Function VT_TEMP() As String
        If m_Dsn_FiType = 1 Then
            VT_TEMP = "#VT_TEMP"
        Else
            VT_TEMP = "VT_TEMP"
        End If
    End Function

    ''' <summary>
    ''' Doubles each single quote so a value can sit inside a quoted SQL literal; for example,
    ''' O'Neil becomes O''Neil. Numeric values are concatenated elsewhere without passing through
    ''' here.
    ''' </summary>
    Private Function SqlText(ByVal p_strValue As String) As String
        SqlText = Replace(p_strValue, "'", "''")
    End Function

    ''' <summary>
    ''' Always throws, so no statement after a call to it runs. Only the message text is carried
    ''' into the new exception, not the original exception object.
    ''' </summary>
    Public Sub RaiseComException(ByVal p_strErrDesc As String)
        Throw New ApplicationException(p_strErrDesc)
    End Sub

    ''' <summary>
    ''' Records a validation message. DoParMontant, DoParPool and DoParQuotas call it just before
    ''' returning False.
    ''' </summary>
    Public Sub SetError(ByVal p_strErrDesc As String)
        m_strError = p_strErrDesc
    End Sub

    ''' <summary>
    ''' Assigns rows by category: a STATUS 12 row whose VIR_TYPE, batch, payer and IDCAT match an
    ''' affectation gets that affectation's account (m_CpteAff), and sometimes its bank
    ''' (m_BanqueAff). Returns True on success and throws with code 21101 on any database error.
    ''' </summary>
    Public Function DoParCat(ByRef p_objConn As ADODB.Connection, ByVal p_iIDBATCH As Integer) As Boolean
        Dim l_objCmd As ADODB.Command
        Dim l_strSQL As String
        Dim l_iIDX As Integer

        l_objCmd = New ADODB.Command
        Try
            l_objCmd.ActiveConnection = p_objConn

            ' Runs once per affectation, in load order. Both updates below leave matched rows at
            ' STATUS 666, so a row matched by an earlier affectation is never reassigned by a
            ' later one.
            For l_iIDX = 0 To m_iAffectations
                ' First pass, for rows whose issuing bank may be replaced: both ACCT_FROM and
                ' BANKEMET are overwritten. STATUS moves from 12 to 666, which takes the row out
                ' of the second pass and out of later affectations.
                l_strSQL = "update " & VT_TEMP() & " set REPARTI=1,STATUS=666"
                l_strSQL = l_strSQL & ",ACCT_FROM='" & SqlText(m_Affectations(l_iIDX).m_CpteAff) & "',BANKEMET='" & SqlText(m_Affectations(l_iIDX).m_BanqueAff) & "'"
                l_strSQL = l_strSQL & " where STATUS=12 and VIR_TYPE=" & m_VirType
                l_strSQL = l_strSQL & " and IDBATCH=" & p_iIDBATCH
                If m_VirType = 6 Then
                    l_strSQL = l_strSQL & " and PAYE='" & SqlText(m_Affectations(l_iIDX).m_Payeur) & "'"
                Else
                    l_strSQL = l_strSQL & " and PAYEUR='" & SqlText(m_Affectations(l_iIDX).m_Payeur) & "'"
                End If
                l_strSQL = l_strSQL & " and IDCAT=" & m_Affectations(l_iIDX).m_IDCat
                ' Keeps rows with no issuing bank, or whose BANKEMET names an ENTITE row flagged
                ' AS_TRANSITION = 1. When no such entity row exists, the subquery yields NULL, the
                ' comparison is not true, and the row is left for the second pass.
                l_strSQL = l_strSQL & " and (BANKEMET is null or BANKEMET = (SELECT VPNAME FROM ENTITE E WHERE E.VPNAME=" & VT_TEMP() & ".BANKEMET and E.AS_TRANSITION = 1))"
                ' The current ACCT_FROM must be a CPTE account flagged AS_TRANSITION_CPTE = 1.
                ' Rows already on an ordinary account are never touched by either pass.
                l_strSQL = l_strSQL & " and ACCT_FROM = (SELECT COMPTE FROM CPTE C WHERE C.COMPTE = " & VT_TEMP() & ".ACCT_FROM and C.AS_TRANSITION_CPTE = 1)"
                l_objCmd.CommandText = l_strSQL
                l_objCmd.Execute()

                ' Second pass, for rows that stay on their own bank: only ACCT_FROM changes. It
                ' catches rows that the first pass left behind because their bank is not a
                ' transition entity.
                l_strSQL = "update " & VT_TEMP() & " set REPARTI=1,STATUS=666"
                l_strSQL = l_strSQL & ",ACCT_FROM='" & SqlText(m_Affectations(l_iIDX).m_CpteAff) & "'"
                l_strSQL = l_strSQL & " where STATUS=12 and VIR_TYPE=" & m_VirType
                l_strSQL = l_strSQL & " and IDBATCH=" & p_iIDBATCH
                If m_VirType = 6 Then
                    l_strSQL = l_strSQL & " and PAYE='" & SqlText(m_Affectations(l_iIDX).m_Payeur) & "'"
                Else
                    l_strSQL = l_strSQL & " and PAYEUR='" & SqlText(m_Affectations(l_iIDX).m_Payeur) & "'"
                End If
                l_strSQL = l_strSQL & " and IDCAT=" & m_Affectations(l_iIDX).m_IDCat
                ' Requires the row's bank to equal the affectation's bank exactly, so a
                ' non-transition bank is reassigned only to an account on that same bank.
                l_strSQL = l_strSQL & " and BANKEMET='" & SqlText(m_Affectations(l_iIDX).m_BanqueAff) & "'"
                l_strSQL = l_strSQL & " and ACCT_FROM = (SELECT COMPTE FROM CPTE C WHERE C.COMPTE = " & VT_TEMP() & ".ACCT_FROM and C.AS_TRANSITION_CPTE = 1)"
                l_objCmd.CommandText = l_strSQL
                l_objCmd.Execute()
            Next
            If Not l_objCmd Is Nothing Then
                l_objCmd = Nothing
            End If
        Catch e As Exception
            ' On failure the command reference is dropped before rethrowing. The updates already
            ' executed for earlier affectations are not undone here.
            If Not l_objCmd Is Nothing Then
                l_objCmd = Nothing
            End If
            ' The message becomes " [ 21101 ] " plus the database error text. The second digit
            ' group (211) identifies this method among the 210xx to 219xx codes.
            RaiseComException(" [ 21101 ] " & e.Message)
        End Try
        ' Reached only when no exception was thrown, because RaiseComException never returns.
        DoParCat = True

    End Function

    ''' <summary>
    ''' Same two-pass assignment as DoParCat, but the affectation is selected by transfer currency:
    ''' CURRENCY_AMOUNT must equal the affectation's m_ISODevise. Throws with code 21201 on database
    ''' errors.
    ''' </summary>
    Public Function DoParDevise(ByRef p_objConn As ADODB.Connection, ByVal p_iIDBATCH As Integer) As Boolean
        Dim l_objCmd As ADODB.Command
        Dim l_strSQL As String
        Dim l_iIDX As Integer

        l_objCmd = New ADODB.Command
        Try
            l_objCmd.ActiveConnection = p_objConn

            For l_iIDX = 0 To m_iAffectations
                l_strSQL = "update " & VT_TEMP() & " set REPARTI=1,STATUS=666"
                l_strSQL = l_strSQL & ",ACCT_FROM='" & SqlText(m_Affectations(l_iIDX).m_CpteAff) & "',BANKEMET='" & SqlText(m_Affectations(l_iIDX).m_BanqueAff) & "'"
                l_strSQL = l_strSQL & " where STATUS=12 and VIR_TYPE=" & m_VirType
                l_strSQL = l_strSQL & " and IDBATCH=" & p_iIDBATCH
                If m_VirType = 6 Then
                    l_strSQL = l_strSQL & " and PAYE='" & SqlText(m_Affectations(l_iIDX).m_Payeur) & "'"
                Else
                    l_strSQL = l_strSQL & " and PAYEUR='" & SqlText(m_Affectations(l_iIDX).m_Payeur) & "'"
                End If
                ' Exact string comparison on the currency code; there is no conversion here,
                ' unlike DoParMontant.
                l_strSQL = l_strSQL & " and CURRENCY_AMOUNT='" & SqlText(m_Affectations(l_iIDX).m_ISODevise) & "'"
                l_strSQL = l_strSQL & " and (BANKEMET is null or BANKEMET = (SELECT VPNAME FROM ENTITE E WHERE E.VPNAME=" & VT_TEMP() & ".BANKEMET and E.AS_TRANSITION = 1))"
                l_strSQL = l_strSQL & " and ACCT_FROM = (SELECT COMPTE FROM CPTE C WHERE C.COMPTE = " & VT_TEMP() & ".ACCT_FROM and C.AS_TRANSITION_CPTE = 1)"
                l_objCmd.CommandText = l_strSQL
                l_objCmd.Execute()

                l_strSQL = "update " & VT_TEMP() & " set REPARTI=1,STATUS=666"
                l_strSQL = l_strSQL & ",ACCT_FROM='" & SqlText(m_Affectations(l_iIDX).m_CpteAff) & "'"
                l_strSQL = l_strSQL & " where STATUS=12 and VIR_TYPE=" & m_VirType
                l_strSQL = l_strSQL & " and IDBATCH=" & p_iIDBATCH
                If m_VirType = 6 Then
                    l_strSQL = l_strSQL & " and PAYE='" & SqlText(m_Affectations(l_iIDX).m_Payeur) & "'"
                Else
                    l_strSQL = l_strSQL & " and PAYEUR='" & SqlText(m_Affectations(l_iIDX).m_Payeur) & "'"
                End If
                l_strSQL = l_strSQL & " and CURRENCY_AMOUNT='" & SqlText(m_Affectations(l_iIDX).m_ISODevise) & "'"
                l_strSQL = l_strSQL & " and BANKEMET='" & SqlText(m_Affectations(l_iIDX).m_BanqueAff) & "'"
                l_strSQL = l_strSQL & " and ACCT_FROM = (SELECT COMPTE FROM CPTE C WHERE C.COMPTE = " & VT_TEMP() & ".ACCT_FROM and C.AS_TRANSITION_CPTE = 1)"
                l_objCmd.CommandText = l_strSQL
                l_objCmd.Execute()
            Next
            If Not l_objCmd Is Nothing Then
                l_objCmd = Nothing
            End If
        Catch e As Exception
            If Not l_objCmd Is Nothing Then
                l_objCmd = Nothing
            End If
            RaiseComException(" [ 21201 ] " & e.Message)
        End Try
        DoParDevise = True

    End Function

    ''' <summary>
    ''' Assigns rows by amount converted into the reference currency, compared with each
    ''' affectation's m_CmpOp, m_ComF1 and m_ComF2. Before any update, it returns False if
    ''' p_strVPNAme has no reference currency (21302) or if some currency in the table has no rate
    ''' (21303).
    ''' </summary>
    Public Function DoParMontant(ByRef p_objConn As ADODB.Connection, ByVal p_iIDBATCH As Integer, ByVal p_strVPNAme As String) As Boolean
        Dim l_objRs As ADODB.Recordset
        Dim l_objCmd As ADODB.Command
        Dim l_strSQL As String
        Dim l_iIDX As Integer
        Dim l_strMissingConv As String

        l_objRs = Nothing
        l_objCmd = New ADODB.Command
        Try
            l_objCmd.ActiveConnection = p_objConn

            'First, we check the devise reference for this entity :

            l_strSQL = "select DEVISE from DEVISE_REF_WEB where VPNAME='" & SqlText(p_strVPNAme) & "'"
            ' The reference currency only has to exist for p_strVPNAme. The conversion queries
            ' below join DEVISE_REF_WEB on each row's own VPNAME.
            l_objCmd.CommandText = l_strSQL
            l_objRs = l_objCmd.Execute

            ' No DEVISE_REF_WEB row for the entity means amounts cannot be compared, so the method
            ' stops before modifying anything.
            If l_objRs.EOF Then
                l_objRs.Close()
                l_objRs = Nothing
                SetError(" [ 21302 ] No reference devise ! ")
                Return False
            End If

            l_objRs.Close()
            l_objRs = Nothing
            'Next, we check conversion for each devise we have in the VIR payment table

            l_strSQL = "Select " & VT_TEMP() & ".CURRENCY_AMOUNT"
            ' CONV classifies each currency found in the table: 2 when it is the reference
            ' currency and has no rate, 0 when it differs from the reference and has no rate, and
            ' 1 when a rate exists.
            l_strSQL = l_strSQL & ",(Case "
            l_strSQL = l_strSQL & "WHEN COURS_DEVISE_WEB.COURS IS NULL AND " & VT_TEMP() & ".CURRENCY_AMOUNT = DEVISE_REF_WEB.DEVISE THEN 2 "
            l_strSQL = l_strSQL & "WHEN COURS_DEVISE_WEB.COURS IS NULL AND " & VT_TEMP() & ".CURRENCY_AMOUNT <> DEVISE_REF_WEB.DEVISE THEN 0 "
            l_strSQL = l_strSQL & "ELSE 1 END) as CONV "
            l_strSQL = l_strSQL & "FROM " & VT_TEMP() & "  "
            ' A left join, so a currency without a rate row still appears, with COURS NULL; that
            ' is what lets CONV detect it.
            l_strSQL = l_strSQL & "LEFT OUTER JOIN COURS_DEVISE_WEB ON COURS_DEVISE_WEB.DEVISE = CURRENCY_AMOUNT AND COURS_DEVISE_WEB.VPNAME = " & VT_TEMP() & ".VPNAME  "
            l_strSQL = l_strSQL & "left outer join DEVISE_REF_WEB on DEVISE_REF_WEB.VPNAME = " & VT_TEMP() & ".VPNAME  "
            ' Grouping returns one row per distinct currency, reference and rate combination
            ' rather than one per transfer. This keeps the missing list short, although a currency
            ' can still appear more than once if it maps to different references.
            l_strSQL = l_strSQL & "group by " & VT_TEMP() & ".CURRENCY_AMOUNT,DEVISE_REF_WEB.DEVISE,COURS_DEVISE_WEB.COURS"

            l_objCmd.CommandText = l_strSQL
            l_objRs = l_objCmd.Execute

            l_strMissingConv = ""

            ' Builds a comma-separated list of currencies with CONV 0; for example, two unmatched
            ' codes X and Y produce "X, Y".
            While Not l_objRs.EOF
                If CInt(l_objRs("CONV").Value) = 0 Then
                    If l_strMissingConv <> "" Then
                        l_strMissingConv = l_strMissingConv & ", "
                    End If
                    l_strMissingConv = l_strMissingConv & CStr(l_objRs("CURRENCY_AMOUNT").Value)
                End If
                l_objRs.MoveNext()
            End While

            l_objRs.Close()
            l_objRs = Nothing

            ' Any missing rate aborts the whole rule, because a row in that currency would
            ' otherwise convert to 0 and could match the wrong amount band.
            If l_strMissingConv <> "" Then
                SetError(" [ 21303 ] Missing devise conversion for " & l_strMissingConv & " !")
                Return False
            End If

            ' Each affectation runs the two-pass update with an extra condition on the converted
            ' amount, built per comparison operator.
            For l_iIDX = 0 To m_iAffectations
                l_strSQL = "update " & VT_TEMP() & " set REPARTI=1,STATUS=666"
                l_strSQL = l_strSQL & ",ACCT_FROM='" & SqlText(m_Affectations(l_iIDX).m_CpteAff) & "',BANKEMET='" & SqlText(m_Affectations(l_iIDX).m_BanqueAff) & "'"
                l_strSQL = l_strSQL & " where STATUS=12 and VIR_TYPE=" & m_VirType
                l_strSQL = l_strSQL & " and IDBATCH=" & p_iIDBATCH
                If m_VirType = 6 Then
                    l_strSQL = l_strSQL & " and PAYE='" & SqlText(m_Affectations(l_iIDX).m_Payeur) & "'"
                Else
                    l_strSQL = l_strSQL & " and PAYEUR='" & SqlText(m_Affectations(l_iIDX).m_Payeur) & "'"
                End If

                ' The "><" operator means a range: the row's converted amount must lie between
                ' m_ComF1 and m_ComF2, with both ends inclusive as SQL BETWEEN defines them.
                If m_Affectations(l_iIDX).m_CmpOp = "><" Then
                    l_strSQL = l_strSQL & " and (Select Case "
                    l_strSQL = l_strSQL & "WHEN COURS_DEVISE_WEB.COURS IS NULL AND " & VT_TEMP() & "2.CURRENCY_AMOUNT = DEVISE_REF_WEB.DEVISE THEN " & VT_TEMP() & "2.AMOUNT   "
                    l_strSQL = l_strSQL & vbTab & vbTab & vbTab & "WHEN COURS_DEVISE_WEB.COURS IS NULL AND " & VT_TEMP() & "2.CURRENCY_AMOUNT <> DEVISE_REF_WEB.DEVISE THEN 0   "
                    ' The converted amount is AMOUNT divided by COURS. For example, AMOUNT 150
                    ' with COURS 1.5 gives 100; a row already in the reference currency with no
                    ' rate keeps its AMOUNT, and one with no rate at all counts as 0.
                    l_strSQL = l_strSQL & vbTab & vbTab & vbTab & "ELSE " & VT_TEMP() & "2.AMOUNT / COURS_DEVISE_WEB.COURS   "
                    l_strSQL = l_strSQL & vbTab & vbTab & "END as amount_conv "
                    l_strSQL = l_strSQL & " FROM " & VT_TEMP() & " " & VT_TEMP() & "2 "
                    l_strSQL = l_strSQL & " LEFT OUTER JOIN COURS_DEVISE_WEB ON COURS_DEVISE_WEB.DEVISE = CURRENCY_AMOUNT AND COURS_DEVISE_WEB.VPNAME = " & VT_TEMP() & "2.VPNAME"
                    l_strSQL = l_strSQL & " left outer join DEVISE_REF_WEB on DEVISE_REF_WEB.VPNAME = " & VT_TEMP() & "2.VPNAME"
                    ' Correlates the scalar subquery to the row being updated through IDTRSVIR, so
                    ' each row is tested against its own converted amount.
                    l_strSQL = l_strSQL & " where " & VT_TEMP() & "2.IDTRSVIR=" & VT_TEMP() & ".IDTRSVIR "
                    ' CStr follows the current culture, so a decimal comma is turned into a point
                    ' for the SQL literal; for example, 1234,5 becomes 1234.5.
                    l_strSQL = l_strSQL & ") between " & CStr(m_Affectations(l_iIDX).m_ComF1).Replace(",", ".")
                    l_strSQL = l_strSQL & " and " & CStr(m_Affectations(l_iIDX).m_ComF2).Replace(",", ".")
                ElseIf m_Affectations(l_iIDX).m_CmpOp = ">" Then
                    l_strSQL = l_strSQL & " and (Select Case "
                    l_strSQL = l_strSQL & "WHEN COURS_DEVISE_WEB.COURS IS NULL AND " & VT_TEMP() & "2.CURRENCY_AMOUNT = DEVISE_REF_WEB.DEVISE THEN " & VT_TEMP() & "2.AMOUNT   "
                    l_strSQL = l_strSQL & vbTab & vbTab & vbTab & "WHEN COURS_DEVISE_WEB.COURS IS NULL AND " & VT_TEMP() & "2.CURRENCY_AMOUNT <> DEVISE_REF_WEB.DEVISE THEN 0   "
                    l_strSQL = l_strSQL & vbTab & vbTab & vbTab & "ELSE " & VT_TEMP() & "2.AMOUNT / COURS_DEVISE_WEB.COURS   "
                    l_strSQL = l_strSQL & vbTab & vbTab & "END as amount_conv "
                    l_strSQL = l_strSQL & " FROM " & VT_TEMP() & " " & VT_TEMP() & "2 "
                    l_strSQL = l_strSQL & " LEFT OUTER JOIN COURS_DEVISE_WEB ON COURS_DEVISE_WEB.DEVISE = CURRENCY_AMOUNT AND COURS_DEVISE_WEB.VPNAME = " & VT_TEMP() & "2.VPNAME"
                    l_strSQL = l_strSQL & " left outer join DEVISE_REF_WEB on DEVISE_REF_WEB.VPNAME = " & VT_TEMP() & "2.VPNAME"
                    l_strSQL = l_strSQL & " where " & VT_TEMP() & "2.IDTRSVIR=" & VT_TEMP() & ".IDTRSVIR "
                    ' Strictly greater than m_ComF1; m_ComF2 is ignored for this operator.
                    l_strSQL = l_strSQL & ")>" & CStr(m_Affectations(l_iIDX).m_ComF1).Replace(",", ".")
                ElseIf m_Affectations(l_iIDX).m_CmpOp = "<" Then
                    l_strSQL = l_strSQL & " and (Select Case "
                    l_strSQL = l_strSQL & "WHEN COURS_DEVISE_WEB.COURS IS NULL AND " & VT_TEMP() & "2.CURRENCY_AMOUNT = DEVISE_REF_WEB.DEVISE THEN " & VT_TEMP() & "2.AMOUNT   "
                    l_strSQL = l_strSQL & vbTab & vbTab & vbTab & "WHEN COURS_DEVISE_WEB.COURS IS NULL AND " & VT_TEMP() & "2.CURRENCY_AMOUNT <> DEVISE_REF_WEB.DEVISE THEN 0   "
                    l_strSQL = l_strSQL & vbTab & vbTab & vbTab & "ELSE " & VT_TEMP() & "2.AMOUNT / COURS_DEVISE_WEB.COURS   "
                    l_strSQL = l_strSQL & vbTab & vbTab & "END as amount_conv "
                    l_strSQL = l_strSQL & " FROM " & VT_TEMP() & " " & VT_TEMP() & "2 "
                    l_strSQL = l_strSQL & " LEFT OUTER JOIN COURS_DEVISE_WEB ON COURS_DEVISE_WEB.DEVISE = CURRENCY_AMOUNT AND COURS_DEVISE_WEB.VPNAME = " & VT_TEMP() & "2.VPNAME"
                    l_strSQL = l_strSQL & " left outer join DEVISE_REF_WEB on DEVISE_REF_WEB.VPNAME = " & VT_TEMP() & "2.VPNAME"
                    l_strSQL = l_strSQL & " where " & VT_TEMP() & "2.IDTRSVIR=" & VT_TEMP() & ".IDTRSVIR "
                    ' Strictly less than m_ComF1.
                    l_strSQL = l_strSQL & ")<" & CStr(m_Affectations(l_iIDX).m_ComF1).Replace(",", ".")
                ElseIf m_Affectations(l_iIDX).m_CmpOp = "=" Then
                    l_strSQL = l_strSQL & " and (Select Case "
                    l_strSQL = l_strSQL & "WHEN COURS_DEVISE_WEB.COURS IS NULL AND " & VT_TEMP() & "2.CURRENCY_AMOUNT = DEVISE_REF_WEB.DEVISE THEN " & VT_TEMP() & "2.AMOUNT   "
                    l_strSQL = l_strSQL & vbTab & vbTab & vbTab & "WHEN COURS_DEVISE_WEB.COURS IS NULL AND " & VT_TEMP() & "2.CURRENCY_AMOUNT <> DEVISE_REF_WEB.DEVISE THEN 0   "
                    l_strSQL = l_strSQL & vbTab & vbTab & vbTab & "ELSE " & VT_TEMP() & "2.AMOUNT / COURS_DEVISE_WEB.COURS   "
                    l_strSQL = l_strSQL & vbTab & vbTab & "END as amount_conv "
                    l_strSQL = l_strSQL & " FROM " & VT_TEMP() & " " & VT_TEMP() & "2 "
                    l_strSQL = l_strSQL & " LEFT OUTER JOIN COURS_DEVISE_WEB ON COURS_DEVISE_WEB.DEVISE = CURRENCY_AMOUNT AND COURS_DEVISE_WEB.VPNAME = " & VT_TEMP() & "2.VPNAME"
                    l_strSQL = l_strSQL & " left outer join DEVISE_REF_WEB on DEVISE_REF_WEB.VPNAME = " & VT_TEMP() & "2.VPNAME"
                    l_strSQL = l_strSQL & " where " & VT_TEMP() & "2.IDTRSVIR=" & VT_TEMP() & ".IDTRSVIR "
                    ' Exact equality with m_ComF1, which is compared against a divided amount, so
                    ' rows with a conversion rate rarely match exactly.
                    l_strSQL = l_strSQL & ")=" & CStr(m_Affectations(l_iIDX).m_ComF1).Replace(",", ".")
                End If

                ' If m_CmpOp holds none of the four operators, no amount condition was added, and
                ' the update matches on payer, batch and account tests alone.
                l_strSQL = l_strSQL & " and (BANKEMET is null or BANKEMET = (SELECT VPNAME FROM ENTITE E WHERE E.VPNAME=" & VT_TEMP() & ".BANKEMET and E.AS_TRANSITION = 1))"
                l_strSQL = l_strSQL & " and ACCT_FROM = (SELECT COMPTE FROM CPTE C WHERE C.COMPTE = " & VT_TEMP() & ".ACCT_FROM and C.AS_TRANSITION_CPTE = 1)"
                l_objCmd.CommandText = l_strSQL
                l_objCmd.Execute()

                ' The second pass repeats the same amount condition, for rows whose bank is kept
                ' and must equal m_BanqueAff.
                l_strSQL = "update " & VT_TEMP() & " set REPARTI=1,STATUS=666"
                l_strSQL = l_strSQL & ",ACCT_FROM='" & SqlText(m_Affectations(l_iIDX).m_CpteAff) & "'"
                l_strSQL = l_strSQL & " where STATUS=12 and VIR_TYPE=" & m_VirType
                l_strSQL = l_strSQL & " and IDBATCH=" & p_iIDBATCH
                If m_VirType = 6 Then
                    l_strSQL = l_strSQL & " and PAYE='" & SqlText(m_Affectations(l_iIDX).m_Payeur) & "'"
                Else
                    l_strSQL = l_strSQL & " and PAYEUR='" & SqlText(m_Affectations(l_iIDX).m_Payeur) & "'"
                End If

                If m_Affectations(l_iIDX).m_CmpOp = "><" Then
                    l_strSQL = l_strSQL & " and (Select Case "
                    l_strSQL = l_strSQL & "WHEN COURS_DEVISE_WEB.COURS IS NULL AND " & VT_TEMP() & "2.CURRENCY_AMOUNT = DEVISE_REF_WEB.DEVISE THEN " & VT_TEMP() & "2.AMOUNT   "
                    l_strSQL = l_strSQL & vbTab & vbTab & vbTab & "WHEN COURS_DEVISE_WEB.COURS IS NULL AND " & VT_TEMP() & "2.CURRENCY_AMOUNT <> DEVISE_REF_WEB.DEVISE THEN 0   "
                    l_strSQL = l_strSQL & vbTab & vbTab & vbTab & "ELSE " & VT_TEMP() & "2.AMOUNT / COURS_DEVISE_WEB.COURS   "
                    l_strSQL = l_strSQL & vbTab & vbTab & "END as amount_conv "
                    l_strSQL = l_strSQL & " FROM " & VT_TEMP() & " " & VT_TEMP() & "2 "
                    l_strSQL = l_strSQL & " LEFT OUTER JOIN COURS_DEVISE_WEB ON COURS_DEVISE_WEB.DEVISE = CURRENCY_AMOUNT AND COURS_DEVISE_WEB.VPNAME = " & VT_TEMP() & "2.VPNAME"
                    l_strSQL = l_strSQL & " left outer join DEVISE_REF_WEB on DEVISE_REF_WEB.VPNAME = " & VT_TEMP() & "2.VPNAME"
                    l_strSQL = l_strSQL & " where " & VT_TEMP() & "2.IDTRSVIR=" & VT_TEMP() & ".IDTRSVIR "
                    l_strSQL = l_strSQL & ") between " & CStr(m_Affectations(l_iIDX).m_ComF1).Replace(",", ".")
                    l_strSQL = l_strSQL & " and " & CStr(m_Affectations(l_iIDX).m_ComF2).Replace(",", ".")
                ElseIf m_Affectations(l_iIDX).m_CmpOp = ">" Then
                    l_strSQL = l_strSQL & " and (Select Case "
                    l_strSQL = l_strSQL & "WHEN COURS_DEVISE_WEB.COURS IS NULL AND " & VT_TEMP() & "2.CURRENCY_AMOUNT = DEVISE_REF_WEB.DEVISE THEN " & VT_TEMP() & "2.AMOUNT   "
                    l_strSQL = l_strSQL & vbTab & vbTab & vbTab & "WHEN COURS_DEVISE_WEB.COURS IS NULL AND " & VT_TEMP() & "2.CURRENCY_AMOUNT <> DEVISE_REF_WEB.DEVISE THEN 0   "
                    l_strSQL = l_strSQL & vbTab & vbTab & vbTab & "ELSE " & VT_TEMP() & "2.AMOUNT / COURS_DEVISE_WEB.COURS   "
                    l_strSQL = l_strSQL & vbTab & vbTab & "END as amount_conv "
                    l_strSQL = l_strSQL & " FROM " & VT_TEMP() & " " & VT_TEMP() & "2 "
                    l_strSQL = l_strSQL & " LEFT OUTER JOIN COURS_DEVISE_WEB ON COURS_DEVISE_WEB.DEVISE = CURRENCY_AMOUNT AND COURS_DEVISE_WEB.VPNAME = " & VT_TEMP() & "2.VPNAME"
                    l_strSQL = l_strSQL & " left outer join DEVISE_REF_WEB on DEVISE_REF_WEB.VPNAME = " & VT_TEMP() & "2.VPNAME"
                    l_strSQL = l_strSQL & " where " & VT_TEMP() & "2.IDTRSVIR=" & VT_TEMP() & ".IDTRSVIR "
                    l_strSQL = l_strSQL & ")>" & CStr(m_Affectations(l_iIDX).m_ComF1).Replace(",", ".")
                ElseIf m_Affectations(l_iIDX).m_CmpOp = "<" Then
                    l_strSQL = l_strSQL & " and (Select Case "
                    l_strSQL = l_strSQL & "WHEN COURS_DEVISE_WEB.COURS IS NULL AND " & VT_TEMP() & "2.CURRENCY_AMOUNT = DEVISE_REF_WEB.DEVISE THEN " & VT_TEMP() & "2.AMOUNT   "
                    l_strSQL = l_strSQL & vbTab & vbTab & vbTab & "WHEN COURS_DEVISE_WEB.COURS IS NULL AND " & VT_TEMP() & "2.CURRENCY_AMOUNT <> DEVISE_REF_WEB.DEVISE THEN 0   "
                    l_strSQL = l_strSQL & vbTab & vbTab & vbTab & "ELSE " & VT_TEMP() & "2.AMOUNT / COURS_DEVISE_WEB.COURS   "
                    l_strSQL = l_strSQL & vbTab & vbTab & "END as amount_conv "
                    l_strSQL = l_strSQL & " FROM " & VT_TEMP() & " " & VT_TEMP() & "2 "
                    l_strSQL = l_strSQL & " LEFT OUTER JOIN COURS_DEVISE_WEB ON COURS_DEVISE_WEB.DEVISE = CURRENCY_AMOUNT AND COURS_DEVISE_WEB.VPNAME = " & VT_TEMP() & "2.VPNAME"
                    l_strSQL = l_strSQL & " left outer join DEVISE_REF_WEB on DEVISE_REF_WEB.VPNAME = " & VT_TEMP() & "2.VPNAME"
                    l_strSQL = l_strSQL & " where " & VT_TEMP() & "2.IDTRSVIR=" & VT_TEMP() & ".IDTRSVIR "
                    l_strSQL = l_strSQL & ")<" & CStr(m_Affectations(l_iIDX).m_ComF1).Replace(",", ".")
                ElseIf m_Affectations(l_iIDX).m_CmpOp = "=" Then
                    l_strSQL = l_strSQL & " and (Select Case "
                    l_strSQL = l_strSQL & "WHEN COURS_DEVISE_WEB.COURS IS NULL AND " & VT_TEMP() & "2.CURRENCY_AMOUNT = DEVISE_REF_WEB.DEVISE THEN " & VT_TEMP() & "2.AMOUNT   "
                    l_strSQL = l_strSQL & vbTab & vbTab & vbTab & "WHEN COURS_DEVISE_WEB.COURS IS NULL AND " & VT_TEMP() & "2.CURRENCY_AMOUNT <> DEVISE_REF_WEB.DEVISE THEN 0   "
                    l_strSQL = l_strSQL & vbTab & vbTab & vbTab & "ELSE " & VT_TEMP() & "2.AMOUNT / COURS_DEVISE_WEB.COURS   "
                    l_strSQL = l_strSQL & vbTab & vbTab & "END as amount_conv "
                    l_strSQL = l_strSQL & " FROM " & VT_TEMP() & " " & VT_TEMP() & "2 "
                    l_strSQL = l_strSQL & " LEFT OUTER JOIN COURS_DEVISE_WEB ON COURS_DEVISE_WEB.DEVISE = CURRENCY_AMOUNT AND COURS_DEVISE_WEB.VPNAME = " & VT_TEMP() & "2.VPNAME"
                    l_strSQL = l_strSQL & " left outer join DEVISE_REF_WEB on DEVISE_REF_WEB.VPNAME = " & VT_TEMP() & "2.VPNAME"
                    l_strSQL = l_strSQL & " where " & VT_TEMP() & "2.IDTRSVIR=" & VT_TEMP() & ".IDTRSVIR "
                    l_strSQL = l_strSQL & ")=" & CStr(m_Affectations(l_iIDX).m_ComF1).Replace(",", ".")
                End If

                l_strSQL = l_strSQL & " and BANKEMET='" & SqlText(m_Affectations(l_iIDX).m_BanqueAff) & "'"
                l_strSQL = l_strSQL & " and ACCT_FROM = (SELECT COMPTE FROM CPTE C WHERE C.COMPTE = " & VT_TEMP() & ".ACCT_FROM and C.AS_TRANSITION_CPTE = 1)"
                l_objCmd.CommandText = l_strSQL
                l_objCmd.Execute()
            Next
            If Not l_objCmd Is Nothing Then
                l_objCmd = Nothing
            End If
        Catch e As Exception
            If Not l_objCmd Is Nothing Then
                l_objCmd = Nothing
            End If
            ' Error code 21301 wraps any database failure. The two validation exits above return
            ' False instead of throwing.
            RaiseComException(" [ 21301 ] " & e.Message)
        End Try

        DoParMontant = True
    End Function

    ''' <summary>
    ''' The simplest rule: an affectation matches on payer alone, plus the common status, type,
    ''' batch and transition-account tests. Throws with code 21401 on errors.
    ''' </summary>
    Public Function DoParPayeur(ByRef p_objConn As ADODB.Connection, ByVal p_iIDBATCH As Integer) As Boolean
        Dim l_objCmd As ADODB.Command
        Dim l_strSQL As String
        Dim l_iIDX As Integer

        l_objCmd = New ADODB.Command
        Try
            l_objCmd.ActiveConnection = p_objConn

            ' Because every affectation here filters only on payer, two affectations for the same
            ' payer mean the first one takes all that payer's rows.
            For l_iIDX = 0 To m_iAffectations
                l_strSQL = "update " & VT_TEMP() & " set REPARTI=1,STATUS=666"
                l_strSQL = l_strSQL & ",ACCT_FROM='" & SqlText(m_Affectations(l_iIDX).m_CpteAff) & "',BANKEMET='" & SqlText(m_Affectations(l_iIDX).m_BanqueAff) & "'"
                l_strSQL = l_strSQL & " where STATUS=12 and VIR_TYPE=" & m_VirType
                l_strSQL = l_strSQL & " and IDBATCH=" & p_iIDBATCH
                If m_VirType = 6 Then
                    l_strSQL = l_strSQL & " and PAYE='" & SqlText(m_Affectations(l_iIDX).m_Payeur) & "'"
                Else
                    l_strSQL = l_strSQL & " and PAYEUR='" & SqlText(m_Affectations(l_iIDX).m_Payeur) & "'"
                End If
                l_strSQL = l_strSQL & " and (BANKEMET is null or BANKEMET = (SELECT VPNAME FROM ENTITE E WHERE E.VPNAME=" & VT_TEMP() & ".BANKEMET and E.AS_TRANSITION = 1))"
                l_strSQL = l_strSQL & " and ACCT_FROM = (SELECT COMPTE FROM CPTE C WHERE C.COMPTE = " & VT_TEMP() & ".ACCT_FROM and C.AS_TRANSITION_CPTE = 1)"
                l_objCmd.CommandText = l_strSQL
                l_objCmd.Execute()

                l_strSQL = "update " & VT_TEMP() & " set REPARTI=1,STATUS=666"
                l_strSQL = l_strSQL & ",ACCT_FROM='" & SqlText(m_Affectations(l_iIDX).m_CpteAff) & "'"
                l_strSQL = l_strSQL & " where STATUS=12 and VIR_TYPE=" & m_VirType
                l_strSQL = l_strSQL & " and IDBATCH=" & p_iIDBATCH
                If m_VirType = 6 Then
                    l_strSQL = l_strSQL & " and PAYE='" & SqlText(m_Affectations(l_iIDX).m_Payeur) & "'"
                Else
                    l_strSQL = l_strSQL & " and PAYEUR='" & SqlText(m_Affectations(l_iIDX).m_Payeur) & "'"
                End If
                ' Rows whose bank is not a transition entity are moved only when it is already the
                ' affectation's bank.
                l_strSQL = l_strSQL & " and BANKEMET='" & SqlText(m_Affectations(l_iIDX).m_BanqueAff) & "'"
                l_strSQL = l_strSQL & " and ACCT_FROM = (SELECT COMPTE FROM CPTE C WHERE C.COMPTE = " & VT_TEMP() & ".ACCT_FROM and C.AS_TRANSITION_CPTE = 1)"
                l_objCmd.CommandText = l_strSQL
                l_objCmd.Execute()
            Next
            If Not l_objCmd Is Nothing Then
                l_objCmd = Nothing
            End If
        Catch e As Exception
            If Not l_objCmd Is Nothing Then
                l_objCmd = Nothing
            End If
            RaiseComException(" [ 21401 ] " & e.Message)
        End Try
        DoParPayeur = True

    End Function

    ''' <summary>
    ''' Assigns rows by the beneficiary's bank code: the beneficiary must appear either in BENEF_TMP
    ''' for the same IDTRSVIR or in BENEF, and in either case its bank code must start with the
    ''' affectation's m_CodeID. Throws with code 21501 on errors.
    ''' </summary>
    Public Function DoParBanquePaye(ByRef p_objConn As ADODB.Connection, ByVal p_iIDBATCH As Integer) As Boolean
        Dim l_objCmd As ADODB.Command
        Dim l_strSQL As String
        Dim l_iIDX As Integer

        l_objCmd = New ADODB.Command
        Try
            l_objCmd.ActiveConnection = p_objConn

            For l_iIDX = 0 To m_iAffectations
                l_strSQL = "update " & VT_TEMP() & " set REPARTI=1,STATUS=666"
                l_strSQL = l_strSQL & ",ACCT_FROM='" & SqlText(m_Affectations(l_iIDX).m_CpteAff) & "',BANKEMET='" & SqlText(m_Affectations(l_iIDX).m_BanqueAff) & "'"
                l_strSQL = l_strSQL & " where STATUS=12 and VIR_TYPE=" & m_VirType
                l_strSQL = l_strSQL & " and IDBATCH=" & p_iIDBATCH
                If m_VirType = 6 Then
                    l_strSQL = l_strSQL & " and PAYE='" & SqlText(m_Affectations(l_iIDX).m_Payeur) & "'"
                    ' For VIR_TYPE 6 the beneficiary is read from BENEF_NAME; otherwise the PAYE
                    ' column is compared with BENEF_NAME. The open parenthesis starts an OR group
                    ' that is closed after the BENEF alternative.
                    l_strSQL = l_strSQL & " and (BENEF_NAME=(select BENEF_NAME from BENEF_TMP where " & VT_TEMP() & ".IDTRSVIR=BENEF_TMP.IDTRSVIR and BENEF_NAME=" & VT_TEMP() & ".BENEF_NAME"
                Else
                    l_strSQL = l_strSQL & " and PAYEUR='" & SqlText(m_Affectations(l_iIDX).m_Payeur) & "'"
                    l_strSQL = l_strSQL & " and (PAYE=(select BENEF_NAME from BENEF_TMP where " & VT_TEMP() & ".IDTRSVIR=BENEF_TMP.IDTRSVIR and BENEF_NAME=" & VT_TEMP() & ".PAYE"
                End If
                ' m_TypeId 1 tests BENEF_BIC_CODE; any other value tests BANK_ID_OTHER. LIKE with
                ' a trailing % is a prefix test, so a code "ABCD" matches any identifier starting
                ' with ABCD.
                If m_Affectations(l_iIDX).m_TypeId = 1 Then
                    l_strSQL = l_strSQL & " and BENEF_BIC_CODE like '" & SqlText(m_Affectations(l_iIDX).m_CodeID) & "%'"
                Else
                    l_strSQL = l_strSQL & " and BANK_ID_OTHER like '" & SqlText(m_Affectations(l_iIDX).m_CodeID) & "%'"
                End If
                ' Closes the BENEF_TMP subquery. The OR branch that follows is still inside the
                ' group opened before it.
                l_strSQL = l_strSQL & ")"
                If m_VirType = 6 Then
                    ' Alternative source: the permanent BENEF table, matched by name only, not by
                    ' IDTRSVIR. It has the same bank-code condition.
                    l_strSQL = l_strSQL & " or BENEF_NAME=(select BENEF_NAME from BENEF where BENEF_NAME=" & VT_TEMP() & ".BENEF_NAME"
                Else
                    l_strSQL = l_strSQL & " or PAYE=(select BENEF_NAME from BENEF where BENEF_NAME=" & VT_TEMP() & ".PAYE"
                End If
                If m_Affectations(l_iIDX).m_TypeId = 1 Then
                    l_strSQL = l_strSQL & " and BENEF_BIC_CODE like '" & SqlText(m_Affectations(l_iIDX).m_CodeID) & "%'"
                Else
                    l_strSQL = l_strSQL & " and BANK_ID_OTHER like '" & SqlText(m_Affectations(l_iIDX).m_CodeID) & "%'"
                End If
                ' The first parenthesis closes the BENEF subquery, the second closes the OR group,
                ' so the status, batch and payer conditions apply to both alternatives.
                l_strSQL = l_strSQL & "))"
                l_strSQL = l_strSQL & " and (BANKEMET is null or BANKEMET = (SELECT VPNAME FROM ENTITE E WHERE E.VPNAME=" & VT_TEMP() & ".BANKEMET and E.AS_TRANSITION = 1))"
                l_strSQL = l_strSQL & " and ACCT_FROM = (SELECT COMPTE FROM CPTE C WHERE C.COMPTE = " & VT_TEMP() & ".ACCT_FROM and C.AS_TRANSITION_CPTE = 1)"
                l_objCmd.CommandText = l_strSQL
                l_objCmd.Execute()

                ' Same beneficiary test for the second pass, where only ACCT_FROM changes and the
                ' row's bank must equal m_BanqueAff.
                l_strSQL = "update " & VT_TEMP() & " set REPARTI=1,STATUS=666"
                l_strSQL = l_strSQL & ",ACCT_FROM='" & SqlText(m_Affectations(l_iIDX).m_CpteAff) & "'"
                l_strSQL = l_strSQL & " where STATUS=12 and VIR_TYPE=" & m_VirType
                l_strSQL = l_strSQL & " and IDBATCH=" & p_iIDBATCH
                If m_VirType = 6 Then
                    l_strSQL = l_strSQL & " and PAYE='" & SqlText(m_Affectations(l_iIDX).m_Payeur) & "'"
                    l_strSQL = l_strSQL & " and (BENEF_NAME=(select BENEF_NAME from BENEF_TMP where " & VT_TEMP() & ".IDTRSVIR=BENEF_TMP.IDTRSVIR and BENEF_NAME=" & VT_TEMP() & ".BENEF_NAME"
                Else
                    l_strSQL = l_strSQL & " and PAYEUR='" & SqlText(m_Affectations(l_iIDX).m_Payeur) & "'"
                    l_strSQL = l_strSQL & " and (PAYE=(select BENEF_NAME from BENEF_TMP where " & VT_TEMP() & ".IDTRSVIR=BENEF_TMP.IDTRSVIR and BENEF_NAME=" & VT_TEMP() & ".PAYE"
                End If
                If m_Affectations(l_iIDX).m_TypeId = 1 Then
                    l_strSQL = l_strSQL & " and BENEF_BIC_CODE like '" & SqlText(m_Affectations(l_iIDX).m_CodeID) & "%'"
                Else
                    l_strSQL = l_strSQL & " and BANK_ID_OTHER like '" & SqlText(m_Affectations(l_iIDX).m_CodeID) & "%'"
                End If
                l_strSQL = l_strSQL & ")"
                If m_VirType = 6 Then
                    l_strSQL = l_strSQL & " or BENEF_NAME=(select BENEF_NAME from BENEF where BENEF_NAME=" & VT_TEMP() & ".BENEF_NAME"
                Else
                    l_strSQL = l_strSQL & " or PAYE=(select BENEF_NAME from BENEF where BENEF_NAME=" & VT_TEMP() & ".PAYE"
                End If
                If m_Affectations(l_iIDX).m_TypeId = 1 Then
                    l_strSQL = l_strSQL & " and BENEF_BIC_CODE like '" & SqlText(m_Affectations(l_iIDX).m_CodeID) & "%'"
                Else
                    l_strSQL = l_strSQL & " and BANK_ID_OTHER like '" & SqlText(m_Affectations(l_iIDX).m_CodeID) & "%'"
                End If
                l_strSQL = l_strSQL & "))"
                l_strSQL = l_strSQL & " and BANKEMET='" & SqlText(m_Affectations(l_iIDX).m_BanqueAff) & "'"
                l_strSQL = l_strSQL & " and ACCT_FROM = (SELECT COMPTE FROM CPTE C WHERE C.COMPTE = " & VT_TEMP() & ".ACCT_FROM and C.AS_TRANSITION_CPTE = 1)"
                l_objCmd.CommandText = l_strSQL
                l_objCmd.Execute()
            Next
            If Not l_objCmd Is Nothing Then
                l_objCmd = Nothing
            End If
        Catch e As Exception
            If Not l_objCmd Is Nothing Then
                l_objCmd = Nothing
            End If
            ' Code 21501 identifies failures in this rule.
            RaiseComException(" [ 21501 ] " & e.Message)
        End Try
        DoParBanquePaye = True

    End Function

    ''' <summary>
    ''' Assigns rows by operation date relative to today: each affectation's m_ComF1 and m_ComF2 are
    ''' day offsets from the current local date, and OP_DATE is compared with the resulting day
    ''' bounds. Throws with code 21601 on errors.
    ''' </summary>
    Public Function DoParDateOp(ByRef p_objConn As ADODB.Connection, ByVal p_iIDBATCH As Integer) As Boolean
        Dim l_objCmd As ADODB.Command
        Dim l_strSQL As String
        Dim l_iIDX As Integer
        Dim l_dt As DateTime = New DateTime
        Dim l_dtEnd As DateTime = New DateTime
        Dim l_strDtStart As String
        Dim l_strDtEnd As String

        l_objCmd = New ADODB.Command
        Try
            l_objCmd.ActiveConnection = p_objConn

            For l_iIDX = 0 To m_iAffectations
                ' Both bounds are recomputed from the clock for each affectation, so a run that
                ' crosses midnight can give different days to different affectations.
                l_dt = DateTime.Now
                l_dtEnd = DateTime.Now
                ' Start day = today + m_ComF1 days. For example, m_ComF1 = -3 gives a start at
                ' 00:00:00 three days ago and a default end at 23:59:59 of that same day.
                l_dt = l_dt.AddDays(m_Affectations(l_iIDX).m_ComF1)
                ' The escaped characters produce the ODBC timestamp literal {ts 'yyyy-MM-dd
                ' 00:00:00'}. The invariant culture keeps the separators as '-' and ':' whatever
                ' the machine's locale.
                l_strDtStart = l_dt.ToString("{\t\s \'yyyy-MM-dd 00:00:00\'}", System.Globalization.DateTimeFormatInfo.InvariantInfo)
                l_strDtEnd = l_dt.ToString("{\t\s \'yyyy-MM-dd 23:59:59\'}", System.Globalization.DateTimeFormatInfo.InvariantInfo)

                ' Only the range operator uses m_ComF2. Its end moves to 23:59:59 of today +
                ' m_ComF2, so -3 and 0 cover the three previous days plus today.
                If m_Affectations(l_iIDX).m_CmpOp = "><" Then
                    l_dtEnd = l_dtEnd.AddDays(m_Affectations(l_iIDX).m_ComF2)
                    l_strDtEnd = l_dtEnd.ToString("{\t\s \'yyyy-MM-dd 23:59:59\'}", System.Globalization.DateTimeFormatInfo.InvariantInfo)
                End If
                l_strSQL = "update " & VT_TEMP() & " set REPARTI=1,STATUS=666"
                l_strSQL = l_strSQL & ",ACCT_FROM='" & SqlText(m_Affectations(l_iIDX).m_CpteAff) & "',BANKEMET='" & SqlText(m_Affectations(l_iIDX).m_BanqueAff) & "'"
                l_strSQL = l_strSQL & " where STATUS=12 and VIR_TYPE=" & m_VirType
                l_strSQL = l_strSQL & " and IDBATCH=" & p_iIDBATCH
                If m_VirType = 6 Then
                    l_strSQL = l_strSQL & " and PAYE='" & SqlText(m_Affectations(l_iIDX).m_Payeur) & "'"
                Else
                    l_strSQL = l_strSQL & " and PAYEUR='" & SqlText(m_Affectations(l_iIDX).m_Payeur) & "'"
                End If
                If m_Affectations(l_iIDX).m_CmpOp = "><" Then
                    ' A range from the start of day m_ComF1 to the end of day m_ComF2, both
                    ' inclusive.
                    l_strSQL = l_strSQL & " and OP_DATE between " & l_strDtStart
                    l_strSQL = l_strSQL & " and " & l_strDtEnd
                ElseIf m_Affectations(l_iIDX).m_CmpOp = ">" Then
                    ' Compared with the start of the target day, so operations later on that day
                    ' also match.
                    l_strSQL = l_strSQL & " and OP_DATE>" & l_strDtStart
                ElseIf m_Affectations(l_iIDX).m_CmpOp = "<" Then
                    ' Strictly before the target day; nothing dated on that day matches.
                    l_strSQL = l_strSQL & " and OP_DATE<" & l_strDtStart
                ElseIf m_Affectations(l_iIDX).m_CmpOp = "=" Then
                    ' The whole target day, from 00:00:00 to 23:59:59.
                    l_strSQL = l_strSQL & " and OP_DATE between " & l_strDtStart
                    l_strSQL = l_strSQL & " and " & l_strDtEnd
                End If
                l_strSQL = l_strSQL & " and (BANKEMET is null or BANKEMET = (SELECT VPNAME FROM ENTITE E WHERE E.VPNAME=" & VT_TEMP() & ".BANKEMET and E.AS_TRANSITION = 1))"
                l_strSQL = l_strSQL & " and ACCT_FROM = (SELECT COMPTE FROM CPTE C WHERE C.COMPTE = " & VT_TEMP() & ".ACCT_FROM and C.AS_TRANSITION_CPTE = 1)"
                l_objCmd.CommandText = l_strSQL
                l_objCmd.Execute()

                l_strSQL = "update " & VT_TEMP() & " set REPARTI=1,STATUS=666"
                l_strSQL = l_strSQL & ",ACCT_FROM='" & SqlText(m_Affectations(l_iIDX).m_CpteAff) & "'"
                l_strSQL = l_strSQL & " where STATUS=12 and VIR_TYPE=" & m_VirType
                l_strSQL = l_strSQL & " and IDBATCH=" & p_iIDBATCH
                If m_VirType = 6 Then
                    l_strSQL = l_strSQL & " and PAYE='" & SqlText(m_Affectations(l_iIDX).m_Payeur) & "'"
                Else
                    l_strSQL = l_strSQL & " and PAYEUR='" & SqlText(m_Affectations(l_iIDX).m_Payeur) & "'"
                End If
                If m_Affectations(l_iIDX).m_CmpOp = "><" Then
                    l_strSQL = l_strSQL & " and OP_DATE between " & l_strDtStart
                    l_strSQL = l_strSQL & " and " & l_strDtEnd
                ElseIf m_Affectations(l_iIDX).m_CmpOp = ">" Then
                    l_strSQL = l_strSQL & " and OP_DATE>" & l_strDtStart
                ElseIf m_Affectations(l_iIDX).m_CmpOp = "<" Then
                    l_strSQL = l_strSQL & " and OP_DATE<" & l_strDtStart
                ElseIf m_Affectations(l_iIDX).m_CmpOp = "=" Then
                    l_strSQL = l_strSQL & " and OP_DATE between " & l_strDtStart
                    l_strSQL = l_strSQL & " and " & l_strDtEnd
                End If
                l_strSQL = l_strSQL & " and BANKEMET='" & SqlText(m_Affectations(l_iIDX).m_BanqueAff) & "'"
                l_strSQL = l_strSQL & " and ACCT_FROM = (SELECT COMPTE FROM CPTE C WHERE C.COMPTE = " & VT_TEMP() & ".ACCT_FROM and C.AS_TRANSITION_CPTE = 1)"
                l_objCmd.CommandText = l_strSQL
                l_objCmd.Execute()
            Next
            If Not l_objCmd Is Nothing Then
                l_objCmd = Nothing
            End If
        Catch e As Exception
            If Not l_objCmd Is Nothing Then
                l_objCmd = Nothing
            End If
            RaiseComException(" [ 21601 ] " & e.Message)
        End Try
        DoParDateOp = True

    End Function

    ''' <summary>
    ''' Spreads STATUS 12 rows across pool accounts so that each moves toward its share of the
    ''' total. It reads the latest job of the entity's pool objective, computes each account's
    ''' remaining target, then assigns transfers, largest first, to the matching account with the
    ''' most room left. Returns False on a missing reference currency (21702) or missing rates
    ''' (21703).
    ''' </summary>
    Public Function DoParPool(ByRef p_objConn As ADODB.Connection, ByVal p_iIDBATCH As Integer, ByVal p_strVPNAme As String) As Boolean
        Dim l_objRs As ADODB.Recordset
        Dim l_objRsTRSV As ADODB.Recordset
        Dim l_objCmd As ADODB.Command
        Dim l_strSQL As String
        Dim l_iIDX As Integer
        Dim l_strMissingConv As String
        Dim l_iIDTRSVIR As Integer
        Dim l_iTRSV_BNK_TRSN As Integer
        Dim l_strTRSV_BANKEMET As String
        Dim l_strTRSV_PAYEUR As String
        Dim l_iIDX_Find As Integer
        Dim l_dAmountTRSV As Double
        Dim l_dAmountRef As Double
        Dim l_dAmountSUM As Double
        Dim l_strCpteTO As String
        Dim l_strBanqueTO As String
        Dim l_iIDOBJ As Integer
        Dim l_iPOOLIDX As Integer

        ' Fixed array with indices 0 to 100, filled from position 0; l_iPOOLIDX counts the entries
        ' actually loaded.
        Dim l_aPooList(100) As PoolItemCalcul


        l_objRs = Nothing
        l_objRsTRSV = Nothing
        l_objCmd = New ADODB.Command
        Try
            l_objCmd.ActiveConnection = p_objConn

            'First, we check the devise reference for this entity :

            l_strSQL = "select DEVISE from DEVISE_REF_WEB where VPNAME='" & SqlText(p_strVPNAme) & "'"
            ' Same reference-currency and rate checks as DoParMontant, with 217xx codes.
            l_objCmd.CommandText = l_strSQL
            l_objRs = l_objCmd.Execute

            If l_objRs.EOF Then
                l_objRs.Close()
                l_objRs = Nothing
                SetError(" [ 21702 ] No reference devise ! ")
                Return False
            End If

            l_objRs.Close()
            l_objRs = Nothing
            'Next, we check conversion for each devise we have in the VIR payment table

            l_strSQL = "Select " & VT_TEMP() & ".CURRENCY_AMOUNT"
            l_strSQL = l_strSQL & ",(Case "
            l_strSQL = l_strSQL & "WHEN COURS_DEVISE_WEB.COURS IS NULL AND " & VT_TEMP() & ".CURRENCY_AMOUNT = DEVISE_REF_WEB.DEVISE THEN 2 "
            l_strSQL = l_strSQL & "WHEN COURS_DEVISE_WEB.COURS IS NULL AND " & VT_TEMP() & ".CURRENCY_AMOUNT <> DEVISE_REF_WEB.DEVISE THEN 0 "
            l_strSQL = l_strSQL & "ELSE 1 END) as CONV "
            l_strSQL = l_strSQL & "FROM " & VT_TEMP() & "  "
            l_strSQL = l_strSQL & "LEFT OUTER JOIN COURS_DEVISE_WEB ON COURS_DEVISE_WEB.DEVISE = CURRENCY_AMOUNT AND COURS_DEVISE_WEB.VPNAME = " & VT_TEMP() & ".VPNAME  "
            l_strSQL = l_strSQL & "left outer join DEVISE_REF_WEB on DEVISE_REF_WEB.VPNAME = " & VT_TEMP() & ".VPNAME  "
            l_strSQL = l_strSQL & "group by " & VT_TEMP() & ".CURRENCY_AMOUNT,DEVISE_REF_WEB.DEVISE,COURS_DEVISE_WEB.COURS"

            l_objCmd.CommandText = l_strSQL
            l_objRs = l_objCmd.Execute

            l_strMissingConv = ""

            While Not l_objRs.EOF
                If CInt(l_objRs("CONV").Value) = 0 Then
                    If l_strMissingConv <> "" Then
                        l_strMissingConv = l_strMissingConv & ", "
                    End If
                    l_strMissingConv = l_strMissingConv & CStr(l_objRs("CURRENCY_AMOUNT").Value)
                End If
                l_objRs.MoveNext()
            End While

            l_objRs.Close()
            l_objRs = Nothing

            If l_strMissingConv <> "" Then
                SetError(" [ 21703 ] Missing devise conversion for " & l_strMissingConv & " !")
                Return False
            End If

            ' OBJ_TYPE 1 selects the pool objective for this entity and payment type. When several
            ' rows match, only the first one read is used.
            l_strSQL = "select IDOBJ from RP_OBJECTIF where VPNAME='" & SqlText(p_strVPNAme) & "' and OBJ_TYPE=1 and VIR_TYPE=" & m_VirType
            l_objCmd.CommandText = l_strSQL
            l_objRs = l_objCmd.Execute

            If Not l_objRs.EOF Then
                l_iIDOBJ = CInt(l_objRs("IDOBJ").Value)
            Else
                l_objRs.Close()
                l_objRs = Nothing
                ' The raised exception is caught by this method's own Catch, so the caller sees "
                ' [ 21701 ]  [ 21704 ] No Objectif found...".
                RaiseComException(" [ 21704 ] No Objectif found for this type of payment.")
            End If

            l_objRs.Close()
            l_objRs = Nothing

            'Getting virement amount to repart

            l_strSQL = "Select sum(Case "
            ' Sums converted amounts over every row in the work table, whatever its status or
            ' batch. This total is the base for each account's percentage share.
            l_strSQL = l_strSQL & "WHEN COURS_DEVISE_WEB.COURS IS NULL AND " & VT_TEMP() & "2.CURRENCY_AMOUNT = DEVISE_REF_WEB.DEVISE THEN " & VT_TEMP() & "2.AMOUNT "
            l_strSQL = l_strSQL & "WHEN COURS_DEVISE_WEB.COURS IS NULL AND " & VT_TEMP() & "2.CURRENCY_AMOUNT <> DEVISE_REF_WEB.DEVISE THEN 0 "
            l_strSQL = l_strSQL & "ELSE " & VT_TEMP() & "2.AMOUNT / COURS_DEVISE_WEB.COURS "
            l_strSQL = l_strSQL & "END) as cnt "
            l_strSQL = l_strSQL & "FROM " & VT_TEMP() & " " & VT_TEMP() & "2 "
            l_strSQL = l_strSQL & "LEFT OUTER JOIN COURS_DEVISE_WEB ON COURS_DEVISE_WEB.DEVISE = CURRENCY_AMOUNT AND COURS_DEVISE_WEB.VPNAME = " & VT_TEMP() & "2.VPNAME "
            l_strSQL = l_strSQL & "left outer join DEVISE_REF_WEB on DEVISE_REF_WEB.VPNAME = " & VT_TEMP() & "2.VPNAME "

            l_objCmd.CommandText = l_strSQL
            l_objRs = l_objCmd.Execute

            ' With no rows, or only NULL conversions, SUM returns NULL, and the total is taken as
            ' 0 so the shares reduce to the stored targets.
            If Not l_objRs.EOF AndAlso Not Convert.IsDBNull(l_objRs("cnt").Value) Then
                l_dAmountSUM = CDbl(l_objRs("cnt").Value)
            Else
                l_dAmountSUM = 0
            End If

            l_objRs.Close()
            l_objRs = Nothing

            l_iPOOLIDX = 0

            'Getting all objectif already reached in the current job !

            l_strSQL = "select PAYEUR,BANQUE,CPTE,(TOTAL_CIBLE-TOTAL_AFFECTE+((CAST(" & CStr(l_dAmountSUM).Replace(",", ".") & " as NUMERIC(19,5))*RP_OBJECTIF_POOL.POURCENT)/100)) as TOTAL_CIBLE_NEW ,( "
            ' TOTAL_CIBLE_NEW = TOTAL_CIBLE - TOTAL_AFFECTE + total * POURCENT / 100. For example,
            ' 1000 - 400 + 2000 * 25 / 100 = 1100. The total is cast to NUMERIC(19,5) so the
            ' division is not integer division.
            l_strSQL = l_strSQL & "Select sum(Case WHEN COURS_DEVISE_WEB.COURS IS NULL AND " & VT_TEMP() & "2.CURRENCY_AMOUNT = DEVISE_REF_WEB.DEVISE THEN " & VT_TEMP() & "2.AMOUNT    "
            l_strSQL = l_strSQL & vbTab & vbTab & vbTab & "WHEN COURS_DEVISE_WEB.COURS IS NULL AND " & VT_TEMP() & "2.CURRENCY_AMOUNT <> DEVISE_REF_WEB.DEVISE THEN 0   "
            l_strSQL = l_strSQL & vbTab & vbTab & vbTab & "ELSE " & VT_TEMP() & "2.AMOUNT / COURS_DEVISE_WEB.COURS  "
            l_strSQL = l_strSQL & vbTab & vbTab & "END) "
            l_strSQL = l_strSQL & "FROM " & VT_TEMP() & " " & VT_TEMP() & "2  "
            l_strSQL = l_strSQL & "LEFT OUTER JOIN COURS_DEVISE_WEB ON COURS_DEVISE_WEB.DEVISE = CURRENCY_AMOUNT AND COURS_DEVISE_WEB.VPNAME = " & VT_TEMP() & "2.VPNAME  "
            l_strSQL = l_strSQL & "left outer join DEVISE_REF_WEB on DEVISE_REF_WEB.VPNAME = " & VT_TEMP() & "2.VPNAME  "
            ' ALREADY_REP sums converted amounts of rows not at STATUS 11 that already sit on this
            ' pool's bank and account. It is subtracted below, so the remaining room counts
            ' transfers already routed there.
            l_strSQL = l_strSQL & "            where (" & VT_TEMP() & "2.STATUS <> 11 And " & VT_TEMP() & "2.BANKEMET = RP_OBJECTIF_POOL.BANQUE And " & VT_TEMP() & "2.ACCT_FROM = RP_OBJECTIF_POOL.CPTE)  "
            l_strSQL = l_strSQL & ") as ALREADY_REP "
            l_strSQL = l_strSQL & "            from RP_OBJECTIF_POOL, RP_OBJECTIF_JOB, RP_OBJECTIF_JOB_POOL "
            ' Only the job with the latest DATE_JOB for this objective is used, joined to its pool
            ' accounts; rows come out with the largest new target first.
            l_strSQL = l_strSQL & "where RP_OBJECTIF_JOB.IDOBJ = " & CStr(l_iIDOBJ) & " and RP_OBJECTIF_JOB.IDJOB=RP_OBJECTIF_JOB_POOL.IDJOB " & _
                " and RP_OBJECTIF_POOL.IDCPTEPOOL=RP_OBJECTIF_JOB_POOL.IDCPTEPOOL " & _
                " and RP_OBJECTIF_JOB.DATE_JOB=(select max(J2.DATE_JOB) from RP_OBJECTIF_JOB J2 where J2.IDOBJ=" & CStr(l_iIDOBJ) & ")" & _
                " order by TOTAL_CIBLE_NEW desc"
            l_objCmd.CommandText = l_strSQL
            l_objRs = l_objCmd.Execute

            ' Remaining room = TOTAL_CIBLE_NEW - ALREADY_REP, for example 1100 - 300 = 800. A NULL
            ' ALREADY_REP, meaning nothing is routed yet, leaves the target unchanged.
            While Not l_objRs.EOF
                l_aPooList(l_iPOOLIDX) = New PoolItemCalcul
                l_aPooList(l_iPOOLIDX).l_strPayeur = CStr(l_objRs("PAYEUR").Value).Trim()
                l_aPooList(l_iPOOLIDX).l_strBanque = CStr(l_objRs("BANQUE").Value).Trim()
                l_aPooList(l_iPOOLIDX).l_strCpte = CStr(l_objRs("CPTE").Value).Trim()
                l_aPooList(l_iPOOLIDX).l_fAmountRef = CDbl(l_objRs("TOTAL_CIBLE_NEW").Value)
                If Not Convert.IsDBNull(l_objRs("ALREADY_REP").Value) Then
                    l_aPooList(l_iPOOLIDX).l_fAmountRef = l_aPooList(l_iPOOLIDX).l_fAmountRef - CDbl(l_objRs("ALREADY_REP").Value)
                End If
                l_objRs.MoveNext()
                l_iPOOLIDX = l_iPOOLIDX + 1
            End While

            l_objRs.Close()
            l_objRs = Nothing

            ' Candidate transfers: every STATUS 12 row on a transition account, with its converted
            ' amount, its issuing bank's AS_TRANSITION flag, and its payer taken from PAYE for
            ' VIR_TYPE 6 and PAYEUR otherwise.
            l_strSQL = "Select "
            'We need the exact amount in the new entity's devise. So we convert it at this time !

            l_strSQL = l_strSQL & "(Case "
            l_strSQL = l_strSQL & "WHEN COURS_DEVISE_WEB.COURS IS NULL AND " & VT_TEMP() & "2.CURRENCY_AMOUNT = DEVISE_REF_WEB.DEVISE THEN " & VT_TEMP() & "2.AMOUNT   "
            l_strSQL = l_strSQL & vbTab & vbTab & vbTab & "WHEN COURS_DEVISE_WEB.COURS IS NULL AND " & VT_TEMP() & "2.CURRENCY_AMOUNT <> DEVISE_REF_WEB.DEVISE THEN 0  "
            l_strSQL = l_strSQL & vbTab & vbTab & vbTab & "ELSE " & VT_TEMP() & "2.AMOUNT / COURS_DEVISE_WEB.COURS  "
            l_strSQL = l_strSQL & vbTab & vbTab & "END) as AMOUNT, IDTRSVIR, E.AS_TRANSITION AS BNK_TRANSITION, BANKEMET, " & _
                " (case WHEN VIR_TYPE=6 THEN " & VT_TEMP() & "2.PAYE ELSE " & VT_TEMP() & "2.PAYEUR END) as PAYEUR"
            l_strSQL = l_strSQL & " FROM " & VT_TEMP() & " " & VT_TEMP() & "2 " & _
                "        left outer join COURS_DEVISE_WEB ON COURS_DEVISE_WEB.DEVISE = CURRENCY_AMOUNT AND COURS_DEVISE_WEB.VPNAME = " & VT_TEMP() & "2.VPNAME " & _
                "         left outer join DEVISE_REF_WEB on DEVISE_REF_WEB.VPNAME = " & VT_TEMP() & "2.VPNAME " & _
                "         left outer join ENTITE E on E.VPNAME=" & VT_TEMP() & "2.BANKEMET "
            ' Largest amounts are placed first, so big transfers go where the most room is left
            ' and smaller ones fill the rest.
            l_strSQL = l_strSQL & " where " & VT_TEMP() & "2.STATUS = 12" & " and " & VT_TEMP() & "2.ACCT_FROM = (SELECT COMPTE FROM CPTE C WHERE C.COMPTE=" & VT_TEMP() & "2.ACCT_FROM" & " and C.AS_TRANSITION_CPTE=1)" & _
                " order by AMOUNT desc"

            l_objCmd.CommandText = l_strSQL
            l_objRsTRSV = l_objCmd.Execute

            While Not l_objRsTRSV.EOF
                l_iIDTRSVIR = CInt(l_objRsTRSV("IDTRSVIR").Value)
                ' A row with no issuing bank is treated like one on a transition bank, so any pool
                ' account of the same payer can take it and its BANKEMET will be set.
                If Not Convert.IsDBNull(l_objRsTRSV("BANKEMET").Value) Then
                    l_iTRSV_BNK_TRSN = CInt(l_objRsTRSV("BNK_TRANSITION").Value)
                    l_strTRSV_BANKEMET = CStr(l_objRsTRSV("BANKEMET").Value).Trim
                Else
                    l_iTRSV_BNK_TRSN = 1
                    l_strTRSV_BANKEMET = ""
                End If
                l_strTRSV_PAYEUR = CStr(l_objRsTRSV("PAYEUR").Value).Trim
                l_dAmountTRSV = CDbl(l_objRsTRSV("AMOUNT").Value)

                l_strCpteTO = ""
                l_strBanqueTO = ""
                l_dAmountRef = 0
                l_iIDX_Find = -1

                ' Scans all pool entries. The first eligible one is taken unconditionally, and a
                ' later one replaces it only if its remaining room is strictly greater, so ties go
                ' to the earlier entry.
                For l_iIDX = 0 To CInt(l_iPOOLIDX - 1)
                    ' Eligible means the same payer, and either the row's bank may be replaced or
                    ' the pool account is on the row's own bank. Remaining room is not required to
                    ' be positive, so an account can be overfilled.
                    If (l_strTRSV_PAYEUR = l_aPooList(l_iIDX).l_strPayeur) And _
                        ((l_iTRSV_BNK_TRSN = 1) Or (l_iTRSV_BNK_TRSN = 0 And l_aPooList(l_iIDX).l_strBanque = l_strTRSV_BANKEMET)) _
                        AndAlso ((l_strBanqueTO = "") Or (l_aPooList(l_iIDX).l_fAmountRef > l_dAmountRef)) Then
                        'Depassement possiblement ? It is ok !
                        l_strCpteTO = l_aPooList(l_iIDX).l_strCpte
                        l_strBanqueTO = l_aPooList(l_iIDX).l_strBanque
                        l_dAmountRef = l_aPooList(l_iIDX).l_fAmountRef
                        l_iIDX_Find = l_iIDX
                    End If
                Next

                ' Updates only when an eligible pool entry was found; otherwise the row stays at
                ' STATUS 12 for later rules.
                If Not (l_strBanqueTO = "" And l_strCpteTO = "") And Not l_iIDX_Find = -1 Then
                    l_strSQL = "update " & VT_TEMP() & " set REPARTI=1,STATUS=666"
                    l_strSQL = l_strSQL & ",ACCT_FROM='" & SqlText(l_strCpteTO) & "' "
                    ' BANKEMET is rewritten only for transition banks. A row on a fixed bank keeps
                    ' it, which is why eligibility required the pool account to be on that bank.
                    If l_iTRSV_BNK_TRSN = 1 Then
                        l_strSQL = l_strSQL & ",BANKEMET='" & SqlText(l_strBanqueTO) & "' "
                    End If
                    ' Targets the single transfer by IDTRSVIR, and STATUS=12 keeps it from
                    ' touching a row that has already been assigned.
                    l_strSQL = l_strSQL & " where STATUS=12 and IDTRSVIR=" & CStr(l_iIDTRSVIR)
                    l_objCmd.CommandText = l_strSQL
                    l_objCmd.Execute()
                    ' Remaining room drops by the transfer's converted amount. For example, pools
                    ' at 800 and 500: a 600 transfer goes to the first (800 → 200), then a 300
                    ' transfer goes to the second (500 > 200), leaving it at 200.
                    l_aPooList(l_iIDX_Find).l_fAmountRef = l_aPooList(l_iIDX_Find).l_fAmountRef - l_dAmountTRSV
                End If

                l_objRsTRSV.MoveNext()
            End While
            l_objRsTRSV.Close()
            l_objRsTRSV = Nothing
            If Not l_objCmd Is Nothing Then
                l_objCmd = Nothing
            End If
            If Not l_objRs Is Nothing Then
                l_objRs = Nothing
            End If
            If Not l_objRsTRSV Is Nothing Then
                l_objRsTRSV = Nothing
            End If
        Catch e As Exception
            If Not l_objCmd Is Nothing Then
                l_objCmd = Nothing
            End If
            If Not l_objRs Is Nothing Then
                l_objRs = Nothing
            End If
            If Not l_objRsTRSV Is Nothing Then
                ' The candidate recordset may still be open when the failure happens inside the
                ' assignment loop, so it is closed explicitly before the exception is rethrown.
                If l_objRsTRSV.State = ADODB.ObjectStateEnum.adStateOpen Then
                    l_objRsTRSV.Close()
                End If
                l_objRsTRSV = Nothing
            End If
            RaiseComException(" [ 21701 ] " & e.Message)
        End Try

        DoParPool = True
    End Function

    ''' <summary>
    ''' Assigns rows by the beneficiary bank's country together with the transfer currency. The
    ''' beneficiary is found in BENEF_TMP for the same IDTRSVIR or in BENEF, with BENEF_BANK_COUNTRY
    ''' equal to m_ISOCountry, and CURRENCY_AMOUNT must equal m_ISODevise. Throws with code 21801.
    ''' </summary>
    Public Function DoParPaysPayeDev(ByRef p_objConn As ADODB.Connection, ByVal p_iIDBATCH As Integer) As Boolean
        Dim l_objCmd As ADODB.Command
        Dim l_strSQL As String
        Dim l_iIDX As Integer

        l_objCmd = New ADODB.Command
        Try
            l_objCmd.ActiveConnection = p_objConn

            For l_iIDX = 0 To m_iAffectations
                l_strSQL = "update " & VT_TEMP() & " set REPARTI=1,STATUS=666"
                l_strSQL = l_strSQL & ",ACCT_FROM='" & SqlText(m_Affectations(l_iIDX).m_CpteAff) & "',BANKEMET='" & SqlText(m_Affectations(l_iIDX).m_BanqueAff) & "'"
                l_strSQL = l_strSQL & " where STATUS=12 and VIR_TYPE=" & m_VirType
                l_strSQL = l_strSQL & " and IDBATCH=" & p_iIDBATCH
                If m_VirType = 6 Then
                    l_strSQL = l_strSQL & " and PAYE='" & SqlText(m_Affectations(l_iIDX).m_Payeur) & "'"
                    l_strSQL = l_strSQL & " and (BENEF_NAME=(select BENEF_NAME from BENEF_TMP where " & VT_TEMP() & ".IDTRSVIR=BENEF_TMP.IDTRSVIR and BENEF_NAME=" & VT_TEMP() & ".BENEF_NAME"
                Else
                    l_strSQL = l_strSQL & " and PAYEUR='" & SqlText(m_Affectations(l_iIDX).m_Payeur) & "'"
                    l_strSQL = l_strSQL & " and (PAYE=(select BENEF_NAME from BENEF_TMP where " & VT_TEMP() & ".IDTRSVIR=BENEF_TMP.IDTRSVIR and BENEF_NAME=" & VT_TEMP() & ".PAYE"
                End If
                ' The country is tested inside each beneficiary subquery, so a beneficiary matches
                ' only through a record with that bank country.
                l_strSQL = l_strSQL & " and BENEF_BANK_COUNTRY = '" & SqlText(m_Affectations(l_iIDX).m_ISOCountry) & "'"
                l_strSQL = l_strSQL & ")"
                If m_VirType = 6 Then
                    l_strSQL = l_strSQL & " or BENEF_NAME=(select BENEF_NAME from BENEF where BENEF_NAME=" & VT_TEMP() & ".BENEF_NAME"
                Else
                    l_strSQL = l_strSQL & " or PAYE=(select BENEF_NAME from BENEF where BENEF_NAME=" & VT_TEMP() & ".PAYE"
                End If
                l_strSQL = l_strSQL & " and BENEF_BANK_COUNTRY = '" & SqlText(m_Affectations(l_iIDX).m_ISOCountry) & "'"
                l_strSQL = l_strSQL & "))"
                ' CURRENCY_AMOUNT is qualified with the work-table name so it is read from the
                ' transfer row and not from a beneficiary table.
                l_strSQL = l_strSQL & " and " & VT_TEMP() & ".CURRENCY_AMOUNT='" & SqlText(m_Affectations(l_iIDX).m_ISODevise) & "'"
                l_strSQL = l_strSQL & " and (BANKEMET is null or BANKEMET = (SELECT VPNAME FROM ENTITE E WHERE E.VPNAME=" & VT_TEMP() & ".BANKEMET and E.AS_TRANSITION = 1))"
                l_strSQL = l_strSQL & " and ACCT_FROM = (SELECT COMPTE FROM CPTE C WHERE C.COMPTE = " & VT_TEMP() & ".ACCT_FROM and C.AS_TRANSITION_CPTE = 1)"
                l_objCmd.CommandText = l_strSQL
                l_objCmd.Execute()

                l_strSQL = "update " & VT_TEMP() & " set REPARTI=1,STATUS=666"
                l_strSQL = l_strSQL & ",ACCT_FROM='" & SqlText(m_Affectations(l_iIDX).m_CpteAff) & "'"
                l_strSQL = l_strSQL & " where STATUS=12 and VIR_TYPE=" & m_VirType
                l_strSQL = l_strSQL & " and IDBATCH=" & p_iIDBATCH
                If m_VirType = 6 Then
                    l_strSQL = l_strSQL & " and PAYE='" & SqlText(m_Affectations(l_iIDX).m_Payeur) & "'"
                    l_strSQL = l_strSQL & " and (BENEF_NAME=(select BENEF_NAME from BENEF_TMP where " & VT_TEMP() & ".IDTRSVIR=BENEF_TMP.IDTRSVIR and BENEF_NAME=" & VT_TEMP() & ".BENEF_NAME"
                Else
                    l_strSQL = l_strSQL & " and PAYEUR='" & SqlText(m_Affectations(l_iIDX).m_Payeur) & "'"
                    l_strSQL = l_strSQL & " and (PAYE=(select BENEF_NAME from BENEF_TMP where " & VT_TEMP() & ".IDTRSVIR=BENEF_TMP.IDTRSVIR and BENEF_NAME=" & VT_TEMP() & ".PAYE"
                End If
                l_strSQL = l_strSQL & " and BENEF_BANK_COUNTRY = '" & SqlText(m_Affectations(l_iIDX).m_ISOCountry) & "'"
                l_strSQL = l_strSQL & ")"
                If m_VirType = 6 Then
                    l_strSQL = l_strSQL & " or BENEF_NAME=(select BENEF_NAME from BENEF where BENEF_NAME=" & VT_TEMP() & ".BENEF_NAME"
                Else
                    l_strSQL = l_strSQL & " or PAYE=(select BENEF_NAME from BENEF where BENEF_NAME=" & VT_TEMP() & ".PAYE"
                End If
                l_strSQL = l_strSQL & " and BENEF_BANK_COUNTRY = '" & SqlText(m_Affectations(l_iIDX).m_ISOCountry) & "'"
                l_strSQL = l_strSQL & "))"
                l_strSQL = l_strSQL & " and " & VT_TEMP() & ".CURRENCY_AMOUNT='" & SqlText(m_Affectations(l_iIDX).m_ISODevise) & "'"
                l_strSQL = l_strSQL & " and BANKEMET='" & SqlText(m_Affectations(l_iIDX).m_BanqueAff) & "'"
                l_strSQL = l_strSQL & " and ACCT_FROM = (SELECT COMPTE FROM CPTE C WHERE C.COMPTE = " & VT_TEMP() & ".ACCT_FROM and C.AS_TRANSITION_CPTE = 1)"
                l_objCmd.CommandText = l_strSQL
                l_objCmd.Execute()
            Next
            If Not l_objCmd Is Nothing Then
                l_objCmd = Nothing
            End If
        Catch e As Exception
            If Not l_objCmd Is Nothing Then
                l_objCmd = Nothing
            End If
            RaiseComException(" [ 21801 ] " & e.Message)
        End Try
        DoParPaysPayeDev = True

    End Function

    ''' <summary>
    ''' Routes STATUS 12 rows to quota accounts until each quota, counted in transfers or in
    ''' converted amount, is reached. It loads the positive remaining quotas of the latest job,
    ''' subtracts what rows already moved have used, then assigns new transfers, largest first, to
    ''' the first quota in priority order that still needs more. Returns False with codes 21902 and
    ''' 21903 on currency problems.
    ''' </summary>
    Public Function DoParQuotas(ByRef p_objConn As ADODB.Connection, ByVal p_iIDBATCH As Integer, ByVal p_strVPNAme As String) As Boolean
        Dim l_objRs As ADODB.Recordset
        Dim l_objRsTRSV As ADODB.Recordset
        Dim l_objCmd As ADODB.Command
        Dim l_strSQL As String
        Dim l_iIDX As Integer
        Dim l_strMissingConv As String
        Dim l_iIDTRSVIR As Integer
        Dim l_iTRSV_BNK_TRSN As Integer
        Dim l_strTRSV_BANKEMET As String
        Dim l_strTRSV_PAYEUR As String
        Dim l_iIDX_Find As Integer
        Dim l_dAmountTRSV As Double
        Dim l_strCpteTO As String
        Dim l_strBanqueTO As String
        Dim l_iIDOBJ As Integer
        Dim l_iQUOIDX As Integer

        ' Fixed array with indices 0 to 100; l_iQUOIDX counts the quotas loaded.
        Dim l_aQuotaList(100) As QuotaItemCalcul


        l_objRs = Nothing
        l_objRsTRSV = Nothing
        l_objCmd = New ADODB.Command
        Try
            l_objCmd.ActiveConnection = p_objConn

            'First, we check the devise reference for this entity :

            l_strSQL = "select DEVISE from DEVISE_REF_WEB where VPNAME='" & SqlText(p_strVPNAme) & "'"
            l_objCmd.CommandText = l_strSQL
            l_objRs = l_objCmd.Execute

            If l_objRs.EOF Then
                l_objRs.Close()
                l_objRs = Nothing
                SetError(" [ 21902 ] No reference devise ! ")
                Return False
            End If

            l_objRs.Close()
            l_objRs = Nothing
            'Next, we check conversion for each devise we have in the VIR payment table

            l_strSQL = "Select " & VT_TEMP() & ".CURRENCY_AMOUNT"
            l_strSQL = l_strSQL & ",(Case "
            l_strSQL = l_strSQL & "WHEN COURS_DEVISE_WEB.COURS IS NULL AND " & VT_TEMP() & ".CURRENCY_AMOUNT = DEVISE_REF_WEB.DEVISE THEN 2 "
            l_strSQL = l_strSQL & "WHEN COURS_DEVISE_WEB.COURS IS NULL AND " & VT_TEMP() & ".CURRENCY_AMOUNT <> DEVISE_REF_WEB.DEVISE THEN 0 "
            l_strSQL = l_strSQL & "ELSE 1 END) as CONV "
            l_strSQL = l_strSQL & "FROM " & VT_TEMP() & "  "
            l_strSQL = l_strSQL & "LEFT OUTER JOIN COURS_DEVISE_WEB ON COURS_DEVISE_WEB.DEVISE = CURRENCY_AMOUNT AND COURS_DEVISE_WEB.VPNAME = " & VT_TEMP() & ".VPNAME  "
            l_strSQL = l_strSQL & "left outer join DEVISE_REF_WEB on DEVISE_REF_WEB.VPNAME = " & VT_TEMP() & ".VPNAME  "
            l_strSQL = l_strSQL & "group by " & VT_TEMP() & ".CURRENCY_AMOUNT,DEVISE_REF_WEB.DEVISE,COURS_DEVISE_WEB.COURS"

            l_objCmd.CommandText = l_strSQL
            l_objRs = l_objCmd.Execute

            l_strMissingConv = ""

            While Not l_objRs.EOF
                If CInt(l_objRs("CONV").Value) = 0 Then
                    If l_strMissingConv <> "" Then
                        l_strMissingConv = l_strMissingConv & ", "
                    End If
                    l_strMissingConv = l_strMissingConv & CStr(l_objRs("CURRENCY_AMOUNT").Value)
                End If
                l_objRs.MoveNext()
            End While

            l_objRs.Close()
            l_objRs = Nothing

            If l_strMissingConv <> "" Then
                SetError(" [ 21903 ] Missing devise conversion for " & l_strMissingConv & " !")
                Return False
            End If


            ' OBJ_TYPE 2 selects the quota objective. If none exists, the raised exception comes
            ' out as " [ 21901 ]  [ 21904 ] ...".
            l_strSQL = "select IDOBJ from RP_OBJECTIF where VPNAME='" & SqlText(p_strVPNAme) & "' and OBJ_TYPE=2 and VIR_TYPE=" & m_VirType
            l_objCmd.CommandText = l_strSQL
            l_objRs = l_objCmd.Execute

            If Not l_objRs.EOF Then
                l_iIDOBJ = CInt(l_objRs("IDOBJ").Value)
            Else
                l_objRs.Close()
                l_objRs = Nothing
                RaiseComException(" [ 21904 ] No Objectif found for this type of payment.")
            End If

            l_objRs.Close()
            l_objRs = Nothing

            'Getting all objectif aready reached in the current job !

            l_iQUOIDX = 0

            ' TO_REACH = objective quota minus the quota already recorded for the latest job, and
            ' only positive differences are kept. Ordering by payer, then PRIORITY ascending, puts
            ' each payer's preferred account first for the first-fit scan.
            l_strSQL = "select PAYEUR,BANQUE,CPTE,EXPRESSION, (RP_OBJECTIF_QUOTA.QUOTA-RP_OBJECTIF_JOB_QUOTA.QUOTA) as TO_REACH " & _
                "            from RP_OBJECTIF_QUOTA, RP_OBJECTIF_JOB, RP_OBJECTIF_JOB_QUOTA " & _
                "where RP_OBJECTIF_JOB.IDOBJ = " & CStr(l_iIDOBJ) & _
                " and (RP_OBJECTIF_QUOTA.QUOTA-RP_OBJECTIF_JOB_QUOTA.QUOTA)>0 " & _
                " and RP_OBJECTIF_JOB.IDJOB=RP_OBJECTIF_JOB_QUOTA.IDJOB " & _
                " and RP_OBJECTIF_QUOTA.IDCPTEQUOTA=RP_OBJECTIF_JOB_QUOTA.IDCPTEQUOTA " & _
                " and RP_OBJECTIF_JOB.DATE_JOB=(select max(J2.DATE_JOB) from RP_OBJECTIF_JOB J2 where J2.IDOBJ=" & CStr(l_iIDOBJ) & _
                ")" & _
                " order by PAYEUR,PRIORITY asc"
            l_objCmd.CommandText = l_strSQL
            l_objRs = l_objCmd.Execute

            ' Loads each remaining quota in query order, which the first-fit scan relies on.
            While Not l_objRs.EOF
                l_aQuotaList(l_iQUOIDX) = New QuotaItemCalcul
                l_aQuotaList(l_iQUOIDX).l_strPayeur = CStr(l_objRs("PAYEUR").Value).Trim()
                l_aQuotaList(l_iQUOIDX).l_strBanque = CStr(l_objRs("BANQUE").Value).Trim()
                l_aQuotaList(l_iQUOIDX).l_strCpte = CStr(l_objRs("CPTE").Value).Trim()
                l_aQuotaList(l_iQUOIDX).l_iType = CInt(l_objRs("EXPRESSION").Value)
                l_aQuotaList(l_iQUOIDX).l_fToReach = CDbl(l_objRs("TO_REACH").Value)
                l_objRs.MoveNext()
                l_iQUOIDX = l_iQUOIDX + 1
            End While

            l_objRs.Close()
            l_objRs = Nothing

            'Calculing amount already done for each quota

            l_strSQL = "Select "
            'We need the exact amount in the new entity's devise. So we convert it at this time !

            l_strSQL = l_strSQL & "(Case "
            ' This query reads rows that are not at STATUS 12, i.e. already placed. Their amounts
            ' count against the quotas before any new assignment.
            l_strSQL = l_strSQL & "WHEN COURS_DEVISE_WEB.COURS IS NULL AND " & VT_TEMP() & "2.CURRENCY_AMOUNT = DEVISE_REF_WEB.DEVISE THEN " & VT_TEMP() & "2.AMOUNT   "
            l_strSQL = l_strSQL & vbTab & vbTab & vbTab & "WHEN COURS_DEVISE_WEB.COURS IS NULL AND " & VT_TEMP() & "2.CURRENCY_AMOUNT <> DEVISE_REF_WEB.DEVISE THEN 0  "
            l_strSQL = l_strSQL & vbTab & vbTab & vbTab & "ELSE " & VT_TEMP() & "2.AMOUNT / COURS_DEVISE_WEB.COURS  "
            l_strSQL = l_strSQL & vbTab & vbTab & "END) as AMOUNT, ACCT_FROM, BANKEMET, " & _
                " (case WHEN VIR_TYPE=6 THEN " & VT_TEMP() & "2.PAYE ELSE " & VT_TEMP() & "2.PAYEUR END) as PAYEUR"
            l_strSQL = l_strSQL & " FROM " & VT_TEMP() & " " & VT_TEMP() & "2 " & _
                "        left outer join COURS_DEVISE_WEB ON COURS_DEVISE_WEB.DEVISE = CURRENCY_AMOUNT AND COURS_DEVISE_WEB.VPNAME = " & VT_TEMP() & "2.VPNAME " & _
                "         left outer join DEVISE_REF_WEB on DEVISE_REF_WEB.VPNAME = " & VT_TEMP() & "2.VPNAME " & _
                " where " & VT_TEMP() & "2.STATUS <> 12 order by AMOUNT desc"
            l_objCmd.CommandText = l_strSQL
            l_objRsTRSV = l_objCmd.Execute

            While Not l_objRsTRSV.EOF
                l_strCpteTO = CStr(l_objRsTRSV("ACCT_FROM").Value).Trim()
                ' A NULL bank becomes an empty string, so it matches only a quota whose BANQUE
                ' trims to empty.
                l_strBanqueTO = If(Convert.IsDBNull(l_objRsTRSV("BANKEMET").Value), "", CStr(l_objRsTRSV("BANKEMET").Value).Trim())
                l_strTRSV_PAYEUR = CStr(l_objRsTRSV("PAYEUR").Value).Trim()
                l_dAmountTRSV = CDbl(l_objRsTRSV("AMOUNT").Value)

                ' Only the first quota with the same account, payer and bank is charged, and Exit
                ' For stops the scan so a row is never counted twice.
                For l_iIDX = 0 To CInt(l_iQUOIDX - 1)
                    If ((l_strCpteTO = l_aQuotaList(l_iIDX).l_strCpte) And (l_strTRSV_PAYEUR = l_aQuotaList(l_iIDX).l_strPayeur) And (l_strBanqueTO = l_aQuotaList(l_iIDX).l_strBanque)) Then
                        ' A count quota loses 1 per row; an amount quota loses the converted
                        ' amount. For example, a count quota of 3 with two rows already there has
                        ' 1 left.
                        If (l_aQuotaList(l_iIDX).l_iType = 0) Then
                            l_aQuotaList(l_iIDX).l_fToReach = l_aQuotaList(l_iIDX).l_fToReach - 1
                        Else
                            l_aQuotaList(l_iIDX).l_fToReach = l_aQuotaList(l_iIDX).l_fToReach - l_dAmountTRSV
                        End If
                        Exit For
                    End If
                Next

                l_objRsTRSV.MoveNext()
            End While

            l_objRsTRSV.Close()
            l_objRsTRSV = Nothing
            'Search for valid transfert for each member of each quota left
            l_strSQL = "Select "
            'We need the exact amount in the new entity's devise. So we convert it at this time !

            l_strSQL = l_strSQL & "(Case "
            ' New candidates are the STATUS 12 rows on transition accounts, largest converted
            ' amount first, with the same bank-flag and payer columns as in DoParPool.
            l_strSQL = l_strSQL & "WHEN COURS_DEVISE_WEB.COURS IS NULL AND " & VT_TEMP() & "2.CURRENCY_AMOUNT = DEVISE_REF_WEB.DEVISE THEN " & VT_TEMP() & "2.AMOUNT   "
            l_strSQL = l_strSQL & vbTab & vbTab & vbTab & "WHEN COURS_DEVISE_WEB.COURS IS NULL AND " & VT_TEMP() & "2.CURRENCY_AMOUNT <> DEVISE_REF_WEB.DEVISE THEN 0  "
            l_strSQL = l_strSQL & vbTab & vbTab & vbTab & "ELSE " & VT_TEMP() & "2.AMOUNT / COURS_DEVISE_WEB.COURS  "
            l_strSQL = l_strSQL & vbTab & vbTab & "END) as AMOUNT, IDTRSVIR, E.AS_TRANSITION AS BNK_TRANSITION, BANKEMET, " & _
                " (case WHEN VIR_TYPE=6 THEN " & VT_TEMP() & "2.PAYE ELSE " & VT_TEMP() & "2.PAYEUR END) as PAYEUR"
            l_strSQL = l_strSQL & " FROM " & VT_TEMP() & " " & VT_TEMP() & "2 " & _
                "        left outer join COURS_DEVISE_WEB ON COURS_DEVISE_WEB.DEVISE = CURRENCY_AMOUNT AND COURS_DEVISE_WEB.VPNAME = " & VT_TEMP() & "2.VPNAME " & _
                "         left outer join DEVISE_REF_WEB on DEVISE_REF_WEB.VPNAME = " & VT_TEMP() & "2.VPNAME " & _
                "         left outer join ENTITE E on E.VPNAME=" & VT_TEMP() & "2.BANKEMET " & _
                " where " & VT_TEMP() & "2.STATUS = 12" & " and " & VT_TEMP() & "2.ACCT_FROM = (SELECT COMPTE FROM CPTE C WHERE C.COMPTE=" & VT_TEMP() & "2.ACCT_FROM" & " and C.AS_TRANSITION_CPTE=1) order by AMOUNT desc"

            l_objCmd.CommandText = l_strSQL
            l_objRsTRSV = l_objCmd.Execute

            While Not l_objRsTRSV.EOF
                l_iIDTRSVIR = CInt(l_objRsTRSV("IDTRSVIR").Value)
                If Not Convert.IsDBNull(l_objRsTRSV("BANKEMET").Value) Then
                    l_iTRSV_BNK_TRSN = CInt(l_objRsTRSV("BNK_TRANSITION").Value)
                    l_strTRSV_BANKEMET = CStr(l_objRsTRSV("BANKEMET").Value).Trim
                Else
                    l_iTRSV_BNK_TRSN = 1
                    l_strTRSV_BANKEMET = ""
                End If
                l_strTRSV_PAYEUR = CStr(l_objRsTRSV("PAYEUR").Value).Trim
                l_dAmountTRSV = CDbl(l_objRsTRSV("AMOUNT").Value)

                l_strCpteTO = ""
                l_strBanqueTO = ""
                l_iIDX_Find = -1

                ' First fit in priority order: the first quota for this payer whose bank rule
                ' allows the row and whose remaining value is still above zero takes it.
                For l_iIDX = 0 To CInt(l_iQUOIDX - 1)
                    If ((l_strTRSV_PAYEUR = l_aQuotaList(l_iIDX).l_strPayeur) And _
                        ((l_iTRSV_BNK_TRSN = 1) Or (l_iTRSV_BNK_TRSN = 0 And l_aQuotaList(l_iIDX).l_strBanque = l_strTRSV_BANKEMET))) AndAlso (l_aQuotaList(l_iIDX).l_fToReach > 0) Then
                        l_strCpteTO = l_aQuotaList(l_iIDX).l_strCpte
                        l_strBanqueTO = l_aQuotaList(l_iIDX).l_strBanque
                        l_iIDX_Find = l_iIDX
                        Exit For
                    End If
                Next

                ' Unmatched rows stay at STATUS 12, so another rule can still take them.
                If Not (l_strBanqueTO = "" And l_strCpteTO = "") And Not l_iIDX_Find = -1 Then
                    l_strSQL = "update " & VT_TEMP() & " set REPARTI=1,STATUS=666"
                    l_strSQL = l_strSQL & ",ACCT_FROM='" & SqlText(l_strCpteTO) & "' "
                    ' As in DoParPool, BANKEMET is overwritten only when the row's bank may be
                    ' replaced.
                    If l_iTRSV_BNK_TRSN = 1 Then
                        l_strSQL = l_strSQL & ",BANKEMET='" & SqlText(l_strBanqueTO) & "' "
                    End If
                    l_strSQL = l_strSQL & " where STATUS=12 and IDTRSVIR=" & CStr(l_iIDTRSVIR)
                    l_objCmd.CommandText = l_strSQL
                    l_objCmd.Execute()
                    ' The same decrement rule as in the first pass keeps counts and amounts
                    ' consistent between the rows already placed and the new assignments.
                    If (l_aQuotaList(l_iIDX_Find).l_iType = 0) Then
                        l_aQuotaList(l_iIDX_Find).l_fToReach = l_aQuotaList(l_iIDX_Find).l_fToReach - 1
                    Else
                        l_aQuotaList(l_iIDX_Find).l_fToReach = l_aQuotaList(l_iIDX_Find).l_fToReach - l_dAmountTRSV
                    End If
                End If

                l_objRsTRSV.MoveNext()
            End While
            l_objRsTRSV.Close()
            l_objRsTRSV = Nothing

            If Not l_objCmd Is Nothing Then
                l_objCmd = Nothing
            End If
            If Not l_objRs Is Nothing Then
                l_objRs = Nothing
            End If
            If Not l_objRsTRSV Is Nothing Then
                l_objRsTRSV = Nothing
            End If
        Catch e As Exception
            If Not l_objCmd Is Nothing Then
                l_objCmd = Nothing
            End If
            If Not l_objRs Is Nothing Then
                l_objRs = Nothing
            End If
            If Not l_objRsTRSV Is Nothing Then
                l_objRsTRSV = Nothing
            End If
            ' Code 21901 wraps any database failure, including the missing-objective exception
            ' raised inside the Try.
            RaiseComException(" [ 21901 ] " & e.Message)
        End Try

        DoParQuotas = True
    End Function

    ''' <summary>
    ''' Runs the rule chosen by m_RegleType, which LoadFromDatabase sets. p_strVPNAme is used only
    ''' by the amount, pool and quota rules. A False result means a validation failure described in
    ''' m_strError; database errors are thrown instead.
    ''' </summary>
    Public Function DoIt(ByRef p_objConn As ADODB.Connection, ByVal p_iIDBATCH As Integer, ByVal p_strVPNAme As String) As Boolean
        If m_RegleType = 1 Then
            Return DoParCat(p_objConn, p_iIDBATCH)
        ElseIf m_RegleType = 2 Then
            Return DoParDevise(p_objConn, p_iIDBATCH)
        ElseIf m_RegleType = 3 Then
            Return DoParMontant(p_objConn, p_iIDBATCH, p_strVPNAme)
        ElseIf m_RegleType = 4 Then
            Return DoParPayeur(p_objConn, p_iIDBATCH)
        ElseIf m_RegleType = 5 Then
            Return DoParBanquePaye(p_objConn, p_iIDBATCH)
        ElseIf m_RegleType = 6 Then
            Return DoParDateOp(p_objConn, p_iIDBATCH)
        ElseIf m_RegleType = 7 Then
            Return DoParPool(p_objConn, p_iIDBATCH, p_strVPNAme)
        ElseIf m_RegleType = 8 Then
            Return DoParPaysPayeDev(p_objConn, p_iIDBATCH)
        ElseIf m_RegleType = 9 Then
            Return DoParQuotas(p_objConn, p_iIDBATCH, p_strVPNAme)
        End If

        ' A rule type outside 1 to 9 does nothing and reports success.
        Return True
    End Function

    ''' <summary>
    ''' Prepares the rule: it stores the payment and rule types, sizes m_Affectations from a count
    ''' of the rule's affectations, then builds and loads one MyRPRegleAffectation per IDAFF. It
    ''' returns False when an affectation fails to load and throws with code 21001 on database
    ''' errors.
    ''' </summary>
    Public Function LoadFromDatabase(ByRef p_objConn As ADODB.Connection, ByVal p_iVirType As Integer, ByVal p_iIDREG As Integer, ByVal p_iRegType As Integer) As Boolean
        Dim l_objRs As ADODB.Recordset
        Dim l_objCmd As ADODB.Command
        Dim l_strSQL As String
        Dim l_iAFF_CNT As Integer
        Dim l_iIDAFF As Integer
        Dim l_iAFFIDX As Integer

        l_objRs = Nothing
        l_objCmd = New ADODB.Command

        ' Types are stored before any query, so they are set even if loading fails afterward.
        m_RegleType = p_iRegType
        m_VirType = p_iVirType

        Try
            l_objCmd.ActiveConnection = p_objConn

            ' The count sizes the array. The second query must return the same number of rows,
            ' because entries are written by position from 0.
            l_strSQL = "select count(IDAFF) as cnt from RP_SCHEMA_REGLE_AFF where IDREG=" & CStr(p_iIDREG)
            l_objCmd.CommandText = l_strSQL
            l_objRs = l_objCmd.Execute

            If Not l_objRs.EOF Then
                l_iAFF_CNT = CInt(l_objRs("cnt").Value)
            Else
                l_iAFF_CNT = 0
            End If

            l_objRs.Close()
            l_objRs = Nothing
            ' Starts as empty (-1). It stays -1 when the rule has no affectations, and
            ' m_Affectations then keeps whatever it held before.
            m_iAffectations = -1

            If l_iAFF_CNT > 0 Then
                m_iAffectations = l_iAFF_CNT - 1
                ' ReDim Preserve keeps existing entries up to the new bound; every index from 0 to
                ' m_iAffectations is then overwritten by the loop below.
                ReDim Preserve m_Affectations(m_iAffectations)
                l_iAFFIDX = 0

                ' Sorting by payer plus rule-specific columns fixes the affectation order: IDNUM
                ' for rule 1, IDSTR for rule 2, and the comparison fields for rules 3 and 4. The
                ' Do methods apply affectations in this order, and the earliest match claims a
                ' row.
                l_strSQL = "select IDAFF from RP_SCHEMA_REGLE_AFF where IDREG=" & CStr(p_iIDREG) & " order by PAYEUR"
                If m_RegleType = 1 Then
                    l_strSQL = l_strSQL & ",IDNUM"
                ElseIf m_RegleType = 2 Then
                    l_strSQL = l_strSQL & ",IDSTR"
                ElseIf m_RegleType = 3 Or m_RegleType = 4 Then
                    l_strSQL = l_strSQL & ",CMP_OP,CMP_F1,CMP_F2"
                End If
                l_objCmd.CommandText = l_strSQL
                l_objRs = l_objCmd.Execute

                While Not l_objRs.EOF
                    l_iIDAFF = CInt(l_objRs("IDAFF").Value)
                    m_Affectations(l_iAFFIDX) = New MyRPRegleAffectation
                    ' Each affectation loads its own details. One failure abandons the whole rule
                    ' with False, leaving m_Affectations partly filled.
                    If Not m_Affectations(l_iAFFIDX).LoadFromDatabase(p_objConn, p_iVirType, p_iIDREG, p_iRegType, l_iIDAFF) Then
                        l_objRs.Close()
                        l_objRs = Nothing
                        Return False
                    End If
                    l_iAFFIDX = l_iAFFIDX + 1
                    l_objRs.MoveNext()
                End While

                l_objRs.Close()
                l_objRs = Nothing

            End If

            If Not l_objRs Is Nothing Then
                l_objRs = Nothing
            End If

            If Not l_objCmd Is Nothing Then
                l_objCmd = Nothing
            End If
        Catch e As Exception
            If Not l_objCmd Is Nothing Then
                l_objCmd = Nothing
            End If
            If Not l_objRs Is Nothing Then
                l_objRs = Nothing
            End If
            ' Code 21001 marks failures while loading the rule. A failure inside an affectation's
            ' own loader surfaces here only if it throws rather than returning False.
            RaiseComException(" [ 21001 ] " & e.Message)
        End Try
        ' Reached only on success or when there are no affectations; the early False return and
        ' the thrown exception both leave before it.
        Return True

    End Function

End Class
