' Exports database rows to text files in two flavours: a mandate file whose layout is chosen by
' FORMAT, and a transfer file filtered by the request and by the current user and entity. Each
' public sub gets its column list, table list and join clause from a helper and appends its own
' constraints. It then runs the SELECT on a client-side cursor over Dsn_Fi and writes one line per
' row to a new file. The transfer export translates each row's category through GetTranscoValue,
' and in some cases keeps only rows whose profile passes m_IsPossibleExp. Those two lookups cache
' their answers in m_HashTransco and m_HashProfil, so each category or profile is resolved once
' and reused for later rows. Errors are re-raised with a bracketed numeric prefix, and the
' WriteStackTrace flag lets only the first raise carry the stack trace inside an HTML comment.
Option Explicit On

Imports System.Collections
Imports System.Text
Imports System.IO
Imports ADODB
Imports TranscodageLib
Imports ModuleRef
Imports Errors


Partial Public Class ImplEXP
    Inherits BASE


#Region "Code from ImplEXP.vb"

    ''' <summary>
    ''' Decides whether rows of a given profile may be written to the transfer file. The profile
    ''' qualifies only when all three of its settings for the transaction type read exactly "YES":
    ''' the same account, the same date and the same currency. The answer is cached per profile id
    ''' as "YES" or "NO". Example: profile 12 with type "2" reads Vdsamedebitedaccount,
    ''' Vdsameexecutiondate and Vdsamecurrency. If all three are "YES", then 12 -&gt; "YES" is
    ''' stored and True is returned. Every later row for profile 12 then skips the query.
    ''' </summary>
    Private Function m_IsPossibleExp(ByVal p_strTypeTrans As String, ByVal p_strIdProfil As String, ByRef p_oCmd As Command) As Boolean

        Dim l_oSB As StringBuilder = Nothing
        Dim l_oADODBRs As Recordset = Nothing
        Dim l_strProvalueForRalmedexCurrency As String = Nothing
        Dim l_strProvalueForRalmedexExecutionDate As String = Nothing
        Dim l_strProvalueForRalmedexCrDbAccount As String = Nothing

        ' False is the result for every path that does not set it: a cached "NO", a failed check,
        ' or an exception.
        m_IsPossibleExp = False

        Try
            'S'il est deja dans la hashtable, on ne cherche pas un profil de saisie possible 
            'car il a été trouvé dans une transactions precedente.
            If (m_HashProfil.ContainsKey(p_strIdProfil)) Then

                ' A cached "NO" leaves through Exit Try, so the Finally block still runs and the
                ' result stays False.
                If (m_HashProfil(p_strIdProfil).ToString() <> "YES") Then
                    Exit Try
                End If
                'return yes

                m_IsPossibleExp = True
                ' Exit Function inside Try still runs Finally. That is harmless here because no
                ' recordset was opened on the cached path.
                Exit Function
            Else
                l_oSB = New StringBuilder("", 1024)

                ' The profile id is appended unquoted, so it is compared as a number. Empty or
                ' non-numeric text gives a failing statement that ends up in the Catch with the
                ' [9016] prefix.
                l_oSB.Append(" SELECT PROFIL_PAY.PROFORMNAME FROM PROFIL_PAY" & " WHERE PROFIL_PAY.IDPROFIL =")
                l_oSB.Append(p_strIdProfil)

                ' This overwrites the CommandText of the command the caller passed in. The
                ' caller's loop keeps reading the recordset it already holds, but that command no
                ' longer carries the caller's query.
                p_oCmd.CommandText = l_oSB.ToString()
                l_oADODBRs = p_oCmd.Execute

                ' Only the first returned row's PROFORMNAME is used for the setting lookups.
                If (Not l_oADODBRs.EOF) Then

                    ' Types "1" to "5" read debited-account, execution-date and currency keys with
                    ' different prefixes. Type "6" reads credited account and maturity date
                    ' instead, under the "pr" prefix.
                    Select Case p_strTypeTrans
                        Case "1"
                            l_strProvalueForRalmedexCrDbAccount = MyBase.GetValueProfilEx(Service_Name, Dsn_App, l_oADODBRs.Fields("PROFORMNAME").Value.ToString(), "Vtsamedebitedaccount", "NO")
                            l_strProvalueForRalmedexExecutionDate = MyBase.GetValueProfilEx(Service_Name, Dsn_App, l_oADODBRs.Fields("PROFORMNAME").Value.ToString(), "Vtsameexecutiondate", "NO")
                            l_strProvalueForRalmedexCurrency = MyBase.GetValueProfilEx(Service_Name, Dsn_App, l_oADODBRs.Fields("PROFORMNAME").Value.ToString(), "Vtsamecurrency", "NO")

                        Case "2"
                            l_strProvalueForRalmedexCrDbAccount = MyBase.GetValueProfilEx(Service_Name, Dsn_App, l_oADODBRs.Fields("PROFORMNAME").Value.ToString(), "Vdsamedebitedaccount", "NO")
                            l_strProvalueForRalmedexExecutionDate = MyBase.GetValueProfilEx(Service_Name, Dsn_App, l_oADODBRs.Fields("PROFORMNAME").Value.ToString(), "Vdsameexecutiondate", "NO")
                            l_strProvalueForRalmedexCurrency = MyBase.GetValueProfilEx(Service_Name, Dsn_App, l_oADODBRs.Fields("PROFORMNAME").Value.ToString(), "Vdsamecurrency", "NO")
                        Case "3"
                            l_strProvalueForRalmedexCrDbAccount = MyBase.GetValueProfilEx(Service_Name, Dsn_App, l_oADODBRs.Fields("PROFORMNAME").Value.ToString(), "Visamedebitedaccount", "NO")
                            l_strProvalueForRalmedexExecutionDate = MyBase.GetValueProfilEx(Service_Name, Dsn_App, l_oADODBRs.Fields("PROFORMNAME").Value.ToString(), "Visameexecutiondate", "NO")
                            l_strProvalueForRalmedexCurrency = MyBase.GetValueProfilEx(Service_Name, Dsn_App, l_oADODBRs.Fields("PROFORMNAME").Value.ToString(), "Visamecurrency", "NO")
                        Case "4"
                            l_strProvalueForRalmedexCrDbAccount = MyBase.GetValueProfilEx(Service_Name, Dsn_App, l_oADODBRs.Fields("PROFORMNAME").Value.ToString(), "Vcsamedebitedaccount", "NO")
                            l_strProvalueForRalmedexExecutionDate = MyBase.GetValueProfilEx(Service_Name, Dsn_App, l_oADODBRs.Fields("PROFORMNAME").Value.ToString(), "Vcsameexecutiondate", "NO")
                            l_strProvalueForRalmedexCurrency = MyBase.GetValueProfilEx(Service_Name, Dsn_App, l_oADODBRs.Fields("PROFORMNAME").Value.ToString(), "Vcsamecurrency", "NO")
                        Case "5"
                            l_strProvalueForRalmedexCrDbAccount = MyBase.GetValueProfilEx(Service_Name, Dsn_App, l_oADODBRs.Fields("PROFORMNAME").Value.ToString(), "chqsamedebitedaccount", "NO")
                            l_strProvalueForRalmedexExecutionDate = MyBase.GetValueProfilEx(Service_Name, Dsn_App, l_oADODBRs.Fields("PROFORMNAME").Value.ToString(), "chqsameexecutiondate", "NO")
                            l_strProvalueForRalmedexCurrency = MyBase.GetValueProfilEx(Service_Name, Dsn_App, l_oADODBRs.Fields("PROFORMNAME").Value.ToString(), "chqsamecurrency", "NO")
                        Case "6"
                            l_strProvalueForRalmedexCrDbAccount = MyBase.GetValueProfilEx(Service_Name, Dsn_App, l_oADODBRs.Fields("PROFORMNAME").Value.ToString(), "prsamecreditedaccount", "NO")
                            l_strProvalueForRalmedexExecutionDate = MyBase.GetValueProfilEx(Service_Name, Dsn_App, l_oADODBRs.Fields("PROFORMNAME").Value.ToString(), "prsamematuritydate", "NO")
                            l_strProvalueForRalmedexCurrency = MyBase.GetValueProfilEx(Service_Name, Dsn_App, l_oADODBRs.Fields("PROFORMNAME").Value.ToString(), "prsamecurrency", "NO")
                        Case Else
                            RaiseComException("Transaction Type Unknown")
                    End Select

                    ' All three values must be exactly "YES". Any other value, including one left
                    ' unset, caches "NO".
                    If (l_strProvalueForRalmedexCrDbAccount = "YES" AndAlso l_strProvalueForRalmedexExecutionDate = "YES" AndAlso _
                            l_strProvalueForRalmedexCurrency = "YES") Then

                        ' Add is reached only when ContainsKey returned False above, so it does
                        ' not meet an existing key on this path.
                        m_HashProfil.Add(p_strIdProfil, "YES")
                        m_IsPossibleExp = True
                        Exit Try
                    Else
                        ' Negative answers are cached too, so a profile that fails once is not
                        ' queried again for later rows.
                        m_HashProfil.Add(p_strIdProfil, "NO")


                    End If
                Else
                    ' A profile id with no PROFIL_PAY row is an error, not a "NO", and nothing is
                    ' cached for it.
                    RaiseComException("Profil Unknown")
                End If
            End If
        Catch ex As Exception
            ' WriteStackTrace is shared state. Only the first error raised on this object includes
            ' the stack trace; later ones carry just the message.
            If (Not WriteStackTrace) Then
                WriteStackTrace = True
                RaiseComException("[9016]" & ex.Message & "<!--" & ex.StackTrace() & "-->")
            Else
                RaiseComException("[9016]" & ex.Message)
            End If
        Finally
            ' The recordset is closed only if it was created and is still open, because Close on a
            ' closed recordset would itself raise.
            If (Not l_oADODBRs Is Nothing) AndAlso l_oADODBRs.State <> ObjectStateEnum.adStateClosed Then
                l_oADODBRs.Close()
            End If
            l_oADODBRs = Nothing
            l_oSB = Nothing
            l_strProvalueForRalmedexCurrency = Nothing
            l_strProvalueForRalmedexExecutionDate = Nothing
            l_strProvalueForRalmedexCrDbAccount = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Turns a comma-separated list of whole numbers into SQL list text rebuilt from the parsed
    ''' values. Each item is trimmed and may have a leading sign. Example: " 3, -07,+12" becomes
    ''' "3,-7,12". An empty string, consecutive commas, or an item such as "1 000" or "4a" fails
    ''' TryParse and throws ArgumentException quoting the whole input.
    ''' </summary>
    Private Function m_ToSqlIntegerList(ByVal p_strValues As String) As String
        Dim l_oSB As New StringBuilder()
        Dim l_lngValue As Long
        For Each l_strItem As String In p_strValues.Split(","c)
            If Not Long.TryParse(l_strItem.Trim(), System.Globalization.NumberStyles.AllowLeadingSign, System.Globalization.CultureInfo.InvariantCulture, l_lngValue) Then
                Throw New ArgumentException("Invalid numeric value in list (" & p_strValues & ")")
            End If
            If l_oSB.Length > 0 Then
                l_oSB.Append(",")
            End If
            ' The parsed Long is written back out in invariant form rather than the original text,
            ' so only digits and a minus sign reach the SQL.
            l_oSB.Append(l_lngValue.ToString(System.Globalization.CultureInfo.InvariantCulture))
        Next
        Return l_oSB.ToString()
    End Function

    ''' <summary>
    ''' Fills p_strCodeFlux, passed by reference, with the translation of a transaction category
    ''' from the CATTRNFLUX table. Results are cached per category id in m_HashTransco, so
    ''' CTranscodage is created only on a cache miss.
    ''' </summary>
    Private Sub GetTranscoValue(ByRef p_strCodeFlux As String, ByVal p_strIdCat As String)

        Dim l_oTransco As CTranscodage = Nothing

        Try
            If (m_HashTransco.ContainsKey(p_strIdCat)) Then
                p_strCodeFlux = m_HashTransco.Item(p_strIdCat).ToString()
            Else
                l_oTransco = New CTranscodage
                p_strCodeFlux = l_oTransco.translate("CATTRNFLUX", p_strIdCat)
                ' The translation is cached before it is checked. An empty translation is stored
                ' as well, and each later row with that category raises the same error again
                ' without calling translate.
                m_HashTransco.Add(p_strIdCat, p_strCodeFlux)
            End If

            ' An empty code is an error, because the transfer line needs the code for its
            ' 10-character flow field.
            If (String.IsNullOrEmpty(p_strCodeFlux)) Then
                RaiseComException("Translation of Transaction category (" & p_strIdCat & ") not found. Please check your transcodage table.")
            End If
        Catch ex As Exception
            If (Not WriteStackTrace) Then
                WriteStackTrace = True
                RaiseComException("[9015]" & ex.Message & "<!--" & ex.StackTrace() & "-->")
            Else
                RaiseComException("[9015]" & ex.Message)
            End If
        Finally
            l_oTransco = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Writes the mandate export file named by p_strExternFile. FORMAT "4" gives fixed-width lines
    ''' and FORMAT "5" gives semicolon-separated padded fields. Any other FORMAT still creates the
    ''' file and walks every row but writes nothing to it.
    ''' </summary>
    Public Sub ImplGenMdteExternFile(ByVal p_strExternFile As String, ByRef p_oValues As REQUESTDATA)
        Dim l_oADODBDatabase As Connection = New Connection()
        Dim l_oADODBCmd As Command = New Command()
        Dim l_oSbStrSelect As StringBuilder = New StringBuilder("", 1024)
        Dim l_oSbSQL As StringBuilder = New StringBuilder("", 4096)
        Dim l_oSbSQLConstr As StringBuilder = New StringBuilder("", 2048)
        Dim l_oADODBRs As Recordset = Nothing
        Dim l_strSQLTable As String = Nothing
        Dim l_strWnoTable As String = Nothing

        Dim l_oFile As System.IO.StreamWriter = Nothing
        Try

            ' l_strSQLTable and l_strWnoTable start as Nothing and are read right after this call,
            ' so this helper must set them along with the select list.
            m_GetSqlElmntForMdteExternFile(l_oSbStrSelect, _
                                            p_oValues("FORMAT").ToString, _
                                            p_oValues("TYPE").ToString, _
                                            l_strSQLTable, _
                                            l_strWnoTable)
            ' The constraint text is appended directly after the join clause, so it must begin
            ' with its own separator and AND.
            m_GetMdteConstraint(l_oSbSQLConstr, p_oValues)

            l_oSbSQL.Append("SELECT ")
            l_oSbSQL.Append(l_oSbStrSelect.ToString)
            l_oSbSQL.Append(" FROM ")
            l_oSbSQL.Append(l_strSQLTable)
            l_oSbSQL.Append(" WHERE ")
            l_oSbSQL.Append(l_strWnoTable)
            l_oSbSQL.Append(l_oSbSQLConstr.ToString)

            ' The cursor location has to be set before Open for the connection to use a
            ' client-side cursor.
            l_oADODBDatabase.CursorLocation = CursorLocationEnum.adUseClient
            l_oADODBDatabase.Open(Dsn_Fi)
            InitConnection(l_oADODBDatabase)
            l_oADODBCmd.ActiveConnection = l_oADODBDatabase
            l_oADODBCmd.CommandText = l_oSbSQL.ToString

            l_oADODBRs = l_oADODBCmd.Execute()

            ' The file is created only after the query has run, so a failing query leaves no new
            ' file. CreateText replaces any existing file of that name.
            l_oFile = File.CreateText(p_strExternFile)

            While (Not l_oADODBRs.EOF)

                ' FORMAT is the same for every row but is compared on each pass. String.Compare
                ' with no options is an exact, case-sensitive match on "4".
                If (String.Compare(p_oValues("FORMAT").ToString(), "4") = 0) Then
                    ' A width such as {3,-35} left-aligns and pads up to 35 characters but never
                    ' cuts, so a longer value widens the line. Only PAYEUR is cut, to its first 10
                    ' characters: "ABCDEFGHIJKLM" gives "ABCDEFGHIJ". RECURRENCE is inverted: "0"
                    ' gives "1" and any other value gives "0". Null REFHST and ICSHST fall back to
                    ' REFERENCE and IDCREAN.
                    l_oFile.WriteLine("{0,-1}{1,-9}{2,-8}{3,-35}{4,-2}{5,-2}{6,-3}{7,-28}{8,-10}{9,-35}{10,-1}{11,-8}{12,-35}{13,-35}{14,-35}{15,-35}", _
                        "1", _
                        "", _
                     If(l_oADODBRs.Fields("PAYE").Value Is System.DBNull.Value, "", l_oADODBRs.Fields("PAYE").Value.ToString()), _
                     If(l_oADODBRs.Fields("REFERENCE").Value Is System.DBNull.Value, "", l_oADODBRs.Fields("REFERENCE").Value.ToString()), _
                     If(l_oADODBRs.Fields("COUNTRY").Value Is System.DBNull.Value, "", l_oADODBRs.Fields("COUNTRY").Value.ToString()), _
                     If(l_oADODBRs.Fields("KEYCTRL").Value Is System.DBNull.Value, "", l_oADODBRs.Fields("KEYCTRL").Value.ToString()), _
                     If(l_oADODBRs.Fields("CODE").Value Is System.DBNull.Value, "", l_oADODBRs.Fields("CODE").Value.ToString()), _
                     If(l_oADODBRs.Fields("IDCREAN").Value Is System.DBNull.Value, "", l_oADODBRs.Fields("IDCREAN").Value.ToString()), _
                     If(l_oADODBRs.Fields("PAYEUR").Value Is System.DBNull.Value, "", l_oADODBRs.Fields("PAYEUR").Value.ToString().Substring(0, Math.Min(10, l_oADODBRs.Fields("PAYEUR").Value.ToString().Length))), _
                     If(l_oADODBRs.Fields("PAYEUR_IBANACCT").Value Is System.DBNull.Value, "", l_oADODBRs.Fields("PAYEUR_IBANACCT").Value.ToString()), _
                     If(l_oADODBRs.Fields("RECURRENCE").Value Is System.DBNull.Value, "", _
                        If(String.Compare(l_oADODBRs.Fields("RECURRENCE").Value.ToString(), "0") = 0, "1", "0")), _
                     If(l_oADODBRs.Fields("DATE_SIGN").Value Is System.DBNull.Value, "", CType(l_oADODBRs.Fields("DATE_SIGN").Value, Date).ToString("ddMMyyyy", System.Globalization.DateTimeFormatInfo.InvariantInfo)), _
                     "", _
                     If(l_oADODBRs.Fields("REFHST").Value Is System.DBNull.Value, _
                            If(l_oADODBRs.Fields("REFERENCE").Value Is System.DBNull.Value, "", l_oADODBRs.Fields("REFERENCE").Value.ToString()), _
                            l_oADODBRs.Fields("REFHST").Value.ToString()), _
                     If(l_oADODBRs.Fields("ICSHST").Value Is System.DBNull.Value, _
                            If(l_oADODBRs.Fields("IDCREAN").Value Is System.DBNull.Value, "", l_oADODBRs.Fields("IDCREAN").Value.ToString()), _
                            l_oADODBRs.Fields("ICSHST").Value.ToString()), _
                     If(l_oADODBRs.Fields("IDMANDAT").Value Is System.DBNull.Value, "", l_oADODBRs.Fields("IDMANDAT").Value.ToString()))

                ElseIf (String.Compare(p_oValues("FORMAT").ToString(), "5") = 0) Then

                    ' Each field is left-padded to its width and followed by a semicolon. STATUS
                    ' is converted to Integer, and only 1 gives "1"; RECURRENCE is copied as
                    ' stored, unlike format 4. DATE_SIGN appears twice, as dd/MM/yyyy.
                    l_oFile.WriteLine("{0,-128};{1,-128};{2,-10};{3,-128};{4,-128};{5,-128};{6,-128};{7,-128};{8,-128};{9,-1};{10,-1};{11,-128};{12,-128};{13,-128};{14,-128};{15,-34};{16,-3};{17,-128};{18,-13};{19,-128};{19,-11}", _
                    If(l_oADODBRs.Fields("REFERENCE").Value Is System.DBNull.Value, "", l_oADODBRs.Fields("REFERENCE").Value.ToString()), _
                    If(l_oADODBRs.Fields("CNT_NUM_ID").Value Is System.DBNull.Value, "", l_oADODBRs.Fields("CNT_NUM_ID").Value.ToString()), _
                    If(l_oADODBRs.Fields("DATE_SIGN").Value Is System.DBNull.Value, "", CType(l_oADODBRs.Fields("DATE_SIGN").Value, Date).ToString("dd/MM/yyyy", System.Globalization.DateTimeFormatInfo.InvariantInfo)), _
                    If(l_oADODBRs.Fields("DATE_SIGN_WHERE").Value Is System.DBNull.Value, "", l_oADODBRs.Fields("DATE_SIGN_WHERE").Value.ToString()), _
                    If(l_oADODBRs.Fields("PAYEUR").Value Is System.DBNull.Value, "", l_oADODBRs.Fields("PAYEUR").Value.ToString()), _
                     "", _
                     "", _
                    If(l_oADODBRs.Fields("PAYE").Value Is System.DBNull.Value, "", l_oADODBRs.Fields("PAYE").Value.ToString()), _
                     "", _
                    If(l_oADODBRs.Fields("STATUS").Value Is System.DBNull.Value, "", If(CType(l_oADODBRs.Fields("STATUS").Value, Integer) = 1, "1", "0")), _
                    If(l_oADODBRs.Fields("RECURRENCE").Value Is System.DBNull.Value, "", l_oADODBRs.Fields("RECURRENCE").Value.ToString()), _
                    If(l_oADODBRs.Fields("DATE_SIGN").Value Is System.DBNull.Value, "", CType(l_oADODBRs.Fields("DATE_SIGN").Value, Date).ToString("dd/MM/yyyy", System.Globalization.DateTimeFormatInfo.InvariantInfo)), _
                     "", _
                    If(l_oADODBRs.Fields("CNT_DESC").Value Is System.DBNull.Value, "", l_oADODBRs.Fields("CNT_DESC").Value.ToString()), _
                     "", _
                    If(l_oADODBRs.Fields("PAYEUR_IBANACCT").Value Is System.DBNull.Value, "", l_oADODBRs.Fields("PAYEUR_IBANACCT").Value.ToString()), _
                    If(l_oADODBRs.Fields("DEVISE_ACCT").Value Is System.DBNull.Value, "", l_oADODBRs.Fields("DEVISE_ACCT").Value.ToString()), _
                    If(l_oADODBRs.Fields("REFHST").Value Is System.DBNull.Value, "", l_oADODBRs.Fields("REFHST").Value.ToString()), _
                      "", _
                      "", _
                       "")
                End If
                ' Without MoveNext the While loop would rewrite the same row forever.
                l_oADODBRs.MoveNext()

            End While
        Catch ex As Exception
            If (Not WriteStackTrace) Then
                WriteStackTrace = True
                RaiseComException("[9018]" & ex.Message & "<!--" & ex.StackTrace() & "-->")
            Else
                RaiseComException("[9018]" & ex.Message)
            End If
        Finally
            ' The database objects are released in Finally, whether the export succeeded or
            ' failed.
            FreeDbContext(l_oADODBRs, l_oADODBCmd, l_oADODBDatabase, 0)
            ' On an error the file is still closed, so the lines written before the failure stay
            ' on disk as a partial export.
            If (Not l_oFile Is Nothing) Then
                l_oFile.Close()
                l_oFile.Dispose()
                l_oFile = Nothing
            End If

            l_oSbStrSelect = Nothing
            l_oSbSQLConstr = Nothing
            l_oSbSQL = Nothing
            l_oSbStrSelect = Nothing
            l_strSQLTable = Nothing
            l_strWnoTable = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Writes the transfer export file named by p_strXuFile. TYPETRANS picks the tables, columns,
    ''' extra constraint and type code through m_GetSqlElmntForXuFile. Optional request keys then
    ''' narrow rows by batch, status, creation date and status date. Fixed filters keep only the
    ''' user's active accounts, categories not excluded for the user, and the current entity. Each
    ''' row becomes one 111-character line: 30+10+15+3+8+35+10.
    ''' </summary>
    Public Sub ImplGenXuPrevFile(ByVal p_strXuFile As String, ByRef p_oValues As REQUESTDATA)

        Dim l_oADODBDatabase As New Connection
        Dim l_oADODBCmd As New Command
        Dim l_oADODBRs As Recordset = Nothing
        Dim l_strCodeFlux As String = Nothing
        Dim l_oSbSelectStr As New StringBuilder("", 1024)
        Dim l_oSbSQLConstr As New StringBuilder("", 2048)
        Dim l_oSbSQL As New StringBuilder("", 4096)
        Dim l_strSQLTable As String = Nothing
        Dim l_strSQLConstr As String = Nothing
        Dim l_strWnoTable As String = Nothing
        Dim l_strTypeTrans As String = Nothing
        Dim l_oFile As StreamWriter = Nothing
        Dim l_intTime As Integer
        Try
            If Not p_oValues.item("TYPETRANS") Is Nothing Then
                ' The returned type code is later put unquoted into the CAT_TRANS_PAY.TYPETRANS
                ' condition and passed to m_IsPossibleExp.
                l_strTypeTrans = m_GetSqlElmntForXuFile(l_oSbSelectStr, _
                                          p_oValues.item("TYPETRANS").ToString(), _
                                          l_strSQLTable, _
                                          l_strSQLConstr, _
                                          l_strWnoTable)
            Else
                RaiseComException("Transaction Type Unknown")
            End If

            'options without IDBATCH
            If p_oValues.item("IDBATCH") Is Nothing Then
                'BATCH = MANUAL
                If p_oValues.item("BATCH") Is Nothing OrElse _
                   String.IsNullOrEmpty(p_oValues.item("BATCH").ToString()) OrElse _
                   String.Compare(p_oValues.item("BATCH").ToString(), "MANUAL") = 0 Then
                    ' A missing, empty or "MANUAL" BATCH keeps only rows with no batch. "ALL" adds
                    ' no batch filter. Any other value is read as a list: "4, 9" gives " AND
                    ' VIR.IDBATCH in (4,9)".
                    l_oSbSQLConstr.Append(" AND VIR.IDBATCH IS NULL ")
                    'Gestion particullière des liste G/D
                ElseIf String.Compare(p_oValues.item("BATCH").ToString(), "ALL") <> 0 Then
                    l_oSbSQLConstr.Append(" AND VIR.IDBATCH in (")
                    l_oSbSQLConstr.Append(m_ToSqlIntegerList(p_oValues.item("BATCH").ToString()))
                    l_oSbSQLConstr.Append(")")
                End If
            Else 'Options with IDBATCH
                ' When IDBATCH is present it takes precedence, and BATCH is not read at all.
                l_oSbSQLConstr.Append(" AND VIR.IDBATCH = ")
                l_oSbSQLConstr.Append(m_ToSqlIntegerList(p_oValues.item("IDBATCH").ToString()))
            End If

            If Not p_oValues.item("expstatus") Is Nothing Then
                ' expstatus is a numeric list such as "1,2", giving " AND VIR.STATUS in(1,2)".
                l_oSbSQLConstr.Append(" AND VIR.STATUS in(")
                l_oSbSQLConstr.Append(m_ToSqlIntegerList(p_oValues.item("expstatus").ToString()))
                l_oSbSQLConstr.Append(")")
            End If

            'on rajoute une condition 'DATECREA sur VIR.REC_DATE
            If Not p_oValues.item("DATECREA") Is Nothing AndAlso Not String.IsNullOrEmpty(p_oValues.item("DATECREA").ToString()) Then
                ' DATECREA is a signed day count around today. CInt throws on non-numeric text,
                ' and that error reaches the Catch with the [9014] prefix.
                l_intTime = CInt(p_oValues.item("DATECREA"))
                ' Dsn_FiType picks the date syntax: trunc and SYSDATE for 2, CAST AS DATE and
                ' CURRENT_DATE for 3, and the float-flooring form otherwise. Every branch compares
                ' calendar days only. Example: -3 keeps records from three days ago through today,
                ' +3 keeps today through three days ahead, and 0 keeps only today.
                If Dsn_FiType = 2 Then
                    If l_intTime < 0 Then
                        l_oSbSQLConstr.Append(" AND trunc(VIR.REC_DATE) ")
                        l_oSbSQLConstr.Append(" <= trunc(SYSDATE)")
                        l_oSbSQLConstr.Append(" AND trunc(VIR.REC_DATE) ")
                        l_oSbSQLConstr.Append(" >= trunc(SYSDATE) - ")
                        l_oSbSQLConstr.Append(Math.Abs(l_intTime))
                    ElseIf l_intTime > 0 Then
                        l_oSbSQLConstr.Append(" AND trunc(VIR.REC_DATE) ")
                        l_oSbSQLConstr.Append(" >= trunc(SYSDATE)")
                        l_oSbSQLConstr.Append(" AND trunc(VIR.REC_DATE) ")
                        l_oSbSQLConstr.Append(" <= trunc(SYSDATE) + ")
                        l_oSbSQLConstr.Append(Math.Abs(l_intTime))
                    ElseIf l_intTime = 0 Then
                        l_oSbSQLConstr.Append(" AND trunc(VIR.REC_DATE) ")
                        l_oSbSQLConstr.Append(" = trunc(SYSDATE)")
                    End If

                ElseIf Dsn_FiType = 3 Then
                    If l_intTime < 0 Then
                        l_oSbSQLConstr.Append(" AND cast(VIR.REC_DATE AS DATE) ")
                        l_oSbSQLConstr.Append(" <= CURRENT_DATE")
                        l_oSbSQLConstr.Append(" AND cast(VIR.REC_DATE AS DATE) ")
                        l_oSbSQLConstr.Append(" >= CURRENT_DATE - ")
                        l_oSbSQLConstr.Append(Math.Abs(l_intTime))
                    ElseIf l_intTime > 0 Then
                        l_oSbSQLConstr.Append(" AND cast(VIR.REC_DATE AS DATE) ")
                        l_oSbSQLConstr.Append(" >= CURRENT_DATE")
                        l_oSbSQLConstr.Append(" AND cast(VIR.REC_DATE AS DATE) ")
                        l_oSbSQLConstr.Append(" <= CURRENT_DATE + ")
                        l_oSbSQLConstr.Append(Math.Abs(l_intTime))
                    ElseIf l_intTime = 0 Then
                        l_oSbSQLConstr.Append(" AND cast(VIR.REC_DATE AS DATE) ")
                        l_oSbSQLConstr.Append(" = CURRENT_DATE")
                    End If

                Else
                    If l_intTime < 0 Then
                        ' Casting a datetime to float and flooring it drops the fractional part,
                        ' which is the time of day. Adding or subtracting an integer then moves
                        ' the date by whole days.
                        l_oSbSQLConstr.Append(" AND CAST(FLOOR(CAST(VIR.REC_DATE AS float)) AS datetime) ")
                        l_oSbSQLConstr.Append(" <= CAST(FLOOR(CAST( getdate() AS float)) AS datetime)")
                        l_oSbSQLConstr.Append(" AND CAST(FLOOR(CAST(VIR.REC_DATE AS float)) AS datetime) ")
                        l_oSbSQLConstr.Append(" >= CAST(FLOOR(CAST( getdate() AS float)) AS datetime) - ")
                        l_oSbSQLConstr.Append(Math.Abs(l_intTime))
                    ElseIf l_intTime > 0 Then
                        l_oSbSQLConstr.Append(" AND CAST(FLOOR(CAST(VIR.REC_DATE AS float)) AS datetime) ")
                        l_oSbSQLConstr.Append(" >= CAST(FLOOR(CAST( getdate() AS float)) AS datetime)")
                        l_oSbSQLConstr.Append(" AND CAST(FLOOR(CAST(VIR.REC_DATE AS float)) AS datetime) ")
                        l_oSbSQLConstr.Append(" <= CAST(FLOOR(CAST( getdate() AS float)) AS datetime) + ")
                        l_oSbSQLConstr.Append(Math.Abs(l_intTime))
                    ElseIf l_intTime = 0 Then
                        l_oSbSQLConstr.Append(" AND CAST(FLOOR(CAST(VIR.REC_DATE AS float)) AS datetime) ")
                        l_oSbSQLConstr.Append(" = CAST(FLOOR(CAST( getdate() AS float)) AS datetime)")
                    End If
                End If
            End If
            'on rajoute une condition 'DATES sur STATUS_VIR.STATUS_DATE pour un status 
            If Not p_oValues.item("DATES") Is Nothing AndAlso Not String.IsNullOrEmpty(p_oValues.item("DATES").ToString()) Then
                ' DATES uses the same signed day window, applied to the status date inside an
                ' EXISTS subquery instead of to VIR.REC_DATE.
                l_intTime = CInt(p_oValues.item("DATES"))

                ' The subquery is tied to the outer row through IDTRSVIR and STATUS, so a transfer
                ' qualifies when one of its own records in the status table with its current
                ' status code has a STATUS_DATE inside the window.
                l_oSbSQLConstr.Append("AND EXISTS ( SELECT STATUS_VIR.IDTRSVIR FROM " & m_strStatusTab & " STATUS_VIR WHERE STATUS_VIR.IDTRSVIR = VIR.IDTRSVIR AND STATUS_VIR.STATUS = VIR.STATUS ")

                If Dsn_FiType = 2 Then
                    If l_intTime < 0 Then
                        l_oSbSQLConstr.Append(" AND trunc(STATUS_VIR.STATUS_DATE) ")
                        l_oSbSQLConstr.Append(" <= trunc(SYSDATE)")
                        l_oSbSQLConstr.Append(" AND trunc(STATUS_VIR.STATUS_DATE) ")
                        l_oSbSQLConstr.Append(" >= trunc(SYSDATE) - ")
                        l_oSbSQLConstr.Append(Math.Abs(l_intTime))
                    ElseIf l_intTime > 0 Then
                        l_oSbSQLConstr.Append(" AND trunc(STATUS_VIR.STATUS_DATE) ")
                        l_oSbSQLConstr.Append(" >= trunc(SYSDATE)")
                        l_oSbSQLConstr.Append(" AND trunc(STATUS_VIR.STATUS_DATE) ")
                        l_oSbSQLConstr.Append(" <= trunc(SYSDATE) + ")
                        l_oSbSQLConstr.Append(Math.Abs(l_intTime))
                    ElseIf l_intTime = 0 Then
                        l_oSbSQLConstr.Append(" AND trunc(STATUS_VIR.STATUS_DATE) ")
                        l_oSbSQLConstr.Append(" = trunc(SYSDATE)")
                    End If

                ElseIf Dsn_FiType = 3 Then
                    If l_intTime < 0 Then
                        l_oSbSQLConstr.Append(" AND cast(STATUS_VIR.STATUS_DATE AS DATE) ")
                        l_oSbSQLConstr.Append(" <= CURRENT_DATE")
                        l_oSbSQLConstr.Append(" AND cast(STATUS_VIR.STATUS_DATE AS DATE) ")
                        l_oSbSQLConstr.Append(" >= CURRENT_DATE - ")
                        l_oSbSQLConstr.Append(Math.Abs(l_intTime))
                    ElseIf l_intTime > 0 Then
                        l_oSbSQLConstr.Append(" AND cast(STATUS_VIR.STATUS_DATE AS DATE) ")
                        l_oSbSQLConstr.Append(" >= CURRENT_DATE")
                        l_oSbSQLConstr.Append(" AND cast(STATUS_VIR.STATUS_DATE AS DATE) ")
                        l_oSbSQLConstr.Append(" <= CURRENT_DATE + ")
                        l_oSbSQLConstr.Append(Math.Abs(l_intTime))
                    ElseIf l_intTime = 0 Then
                        l_oSbSQLConstr.Append(" AND cast(STATUS_VIR.STATUS_DATE AS DATE) ")
                        l_oSbSQLConstr.Append(" = CURRENT_DATE")
                    End If

                Else
                    If l_intTime < 0 Then
                        l_oSbSQLConstr.Append(" AND CAST(FLOOR(CAST(STATUS_VIR.STATUS_DATE AS float)) AS datetime) ")
                        l_oSbSQLConstr.Append(" <= CAST(FLOOR(CAST( getdate() AS float)) AS datetime)")
                        l_oSbSQLConstr.Append(" AND CAST(FLOOR(CAST(STATUS_VIR.STATUS_DATE AS float)) AS datetime) ")
                        l_oSbSQLConstr.Append(" >= CAST(FLOOR(CAST( getdate() AS float)) AS datetime) - ")
                        l_oSbSQLConstr.Append(Math.Abs(l_intTime))
                    ElseIf l_intTime > 0 Then
                        l_oSbSQLConstr.Append(" AND CAST(FLOOR(CAST(STATUS_VIR.STATUS_DATE AS float)) AS datetime) ")
                        l_oSbSQLConstr.Append(" >= CAST(FLOOR(CAST( getdate() AS float)) AS datetime)")
                        l_oSbSQLConstr.Append(" AND CAST(FLOOR(CAST(STATUS_VIR.STATUS_DATE AS float)) AS datetime) ")
                        l_oSbSQLConstr.Append(" <= CAST(FLOOR(CAST( getdate() AS float)) AS datetime) + ")
                        l_oSbSQLConstr.Append(Math.Abs(l_intTime))
                    ElseIf l_intTime = 0 Then
                        l_oSbSQLConstr.Append(" AND CAST(FLOOR(CAST(STATUS_VIR.STATUS_DATE AS float)) AS datetime) ")
                        l_oSbSQLConstr.Append(" = CAST(FLOOR(CAST( getdate() AS float)) AS datetime)")
                    End If
                End If
                ' This closes the EXISTS opened above. It is appended only inside this block, so
                ' the parentheses stay balanced when DATES is absent.
                l_oSbSQLConstr.Append(")")
            End If

            ' Only active accounts are kept that the user reaches through either USCPT or AMITIE.
            ' Single quotes in the user name are doubled so the name stays one SQL string literal.
            l_oSbSQLConstr.Append(" AND CPTE.COMPTE_ACTIF = 1 AND CPTE.COMPTE IN ( select COMPTE as UCMPT from USCPT where VUNAME='")
            l_oSbSQLConstr.Append(Replace(User_Name, "'", "''"))
            l_oSbSQLConstr.Append("' Union select COMPTE as UCMPT from AMITIE where VUNAME='")
            l_oSbSQLConstr.Append(Replace(User_Name, "'", "''"))
            l_oSbSQLConstr.Append("' )")


            ' Categories listed for this user in AUTOACCTRANS are excluded. The category join to
            ' CAT_TRANS_PAY also pins the transaction type and the entity name, which is
            ' quote-doubled like the user name.
            l_oSbSQLConstr.Append(" and VIR.IDCAT not in (select IDCAT from AUTOACCTRANS where VUNAME='")
            l_oSbSQLConstr.Append(Replace(User_Name, "'", "''"))
            l_oSbSQLConstr.Append("') and VIR.IDCAT=CAT_TRANS_PAY.IDCAT and CAT_TRANS_PAY.TYPETRANS=")
            l_oSbSQLConstr.Append(l_strTypeTrans)
            l_oSbSQLConstr.Append(" and CAT_TRANS_PAY.VPNAME='")
            l_oSbSQLConstr.Append(Replace(Entity_Name, "'", "''"))
            l_oSbSQLConstr.Append("'")

            l_oSbSQL.Append("SELECT ")
            l_oSbSQL.Append(l_oSbSelectStr.ToString)
            l_oSbSQL.Append(" FROM ")
            l_oSbSQL.Append(l_strSQLTable)
            l_oSbSQL.Append(" WHERE ")
            l_oSbSQL.Append(l_strWnoTable)
            l_oSbSQL.Append(l_oSbSQLConstr.ToString)
            ' The helper's extra constraint goes last. Whether it is empty also decides, in the
            ' loop, which line layout is used and whether the profile check applies.
            l_oSbSQL.Append(l_strSQLConstr)

            l_oADODBDatabase.CursorLocation = CursorLocationEnum.adUseClient
            l_oADODBDatabase.Open(Dsn_Fi)
            InitConnection(l_oADODBDatabase)
            l_oADODBCmd.ActiveConnection = l_oADODBDatabase
            l_oADODBCmd.CommandText = l_oSbSQL.ToString

            l_oADODBRs = l_oADODBCmd.Execute()

            l_oFile = File.CreateText(p_strXuFile)

            While (Not l_oADODBRs.EOF)
                ' The category is translated before the profile check. So a category with no
                ' translation stops the whole export even for a row the profile check would have
                ' skipped.
                GetTranscoValue(l_strCodeFlux, l_oADODBRs.Fields("IDCAT").Value.ToString())
                ' With a helper constraint, only rows whose profile passes m_IsPossibleExp are
                ' written, using IDREMISE and LIB_REMISE. Without one, every row is written, using
                ' IDTRSVIR and REFERENCE.
                If Not String.IsNullOrEmpty(l_strSQLConstr) Then
                    ' Vérification de possibilité d'OUT depuis le profil
                    If m_IsPossibleExp(l_strTypeTrans, l_oADODBRs.Fields("IDPROFIL").Value.ToString(), l_oADODBCmd) = True Then
                        ' PadRight followed by Substring gives each field its exact width, padding
                        ' short values and cutting long ones. Null text fields become blanks
                        ' because DBNull converts to an empty string. The dot-to-comma swap in
                        ' AMOUNT comes after cutting, so the width stays 15: "1234.5" becomes
                        ' "1234,5" followed by nine spaces. OP_DATE is converted without a null
                        ' check.
                        l_oFile.WriteLine("{0}{1}{2}{3}{4}{5}{6}", _
                             l_oADODBRs.Fields("ACCT_FROM").Value.ToString().PadRight(30, " "c).Substring(0, 30), _
                             l_strCodeFlux.PadRight(10, " "c).Substring(0, 10), _
                             l_oADODBRs.Fields("AMOUNT").Value.ToString().PadRight(15, " "c).Substring(0, 15).Replace(".", ","), _
                             l_oADODBRs.Fields("CURRENCY_AMOUNT").Value.ToString().PadRight(3, " "c).Substring(0, 3), _
                            CType(l_oADODBRs.Fields("OP_DATE").Value, Date).ToString("ddMMyyyy", System.Globalization.DateTimeFormatInfo.InvariantInfo), _
                             l_oADODBRs.Fields("IDREMISE").Value.ToString().PadRight(35, " "c).Substring(0, 35), _
                             l_oADODBRs.Fields("LIB_REMISE").Value.ToString().PadRight(10, " "c).Substring(0, 10))

                    End If
                Else
                    ' Same widths and field order as the other layout; only the last two fields
                    ' come from IDTRSVIR and REFERENCE.
                    l_oFile.WriteLine("{0}{1}{2}{3}{4}{5}{6}", _
                         l_oADODBRs.Fields("ACCT_FROM").Value.ToString().PadRight(30, " "c).Substring(0, 30), _
                         l_strCodeFlux.PadRight(10, " "c).Substring(0, 10), _
                         l_oADODBRs.Fields("AMOUNT").Value.ToString().PadRight(15, " "c).Substring(0, 15).Replace(".", ","), _
                         l_oADODBRs.Fields("CURRENCY_AMOUNT").Value.ToString().PadRight(3, " "c).Substring(0, 3), _
                        CType(l_oADODBRs.Fields("OP_DATE").Value, Date).ToString("ddMMyyyy", System.Globalization.DateTimeFormatInfo.InvariantInfo), _
                         l_oADODBRs.Fields("IDTRSVIR").Value.ToString().PadRight(35, " "c).Substring(0, 35), _
                         l_oADODBRs.Fields("REFERENCE").Value.ToString().PadRight(10, " "c).Substring(0, 10))

                End If
                ' Moving to the next row ends each pass; the loop stops at EOF.
                l_oADODBRs.MoveNext()
            End While
        Catch ex As Exception
            ' This is the same first-error-only stack trace rule as the other methods, under the
            ' [9014] prefix.
            If (Not WriteStackTrace) Then
                WriteStackTrace = True
                RaiseComException("[9014]" & ex.Message & "<!--" & ex.StackTrace() & "-->")
            Else
                RaiseComException("[9014]" & ex.Message)
            End If
        Finally
            ' As in the mandate export, the file is closed even after an error, so any lines
            ' already written remain on disk.
            FreeDbContext(l_oADODBRs, l_oADODBCmd, l_oADODBDatabase, 0)
            If (Not l_oFile Is Nothing) Then
                l_oFile.Close()
                l_oFile.Dispose()
                l_oFile = Nothing
            End If

            l_oSbSelectStr = Nothing
            l_oSbSQLConstr = Nothing
            l_oSbSQL = Nothing
            l_oSbSelectStr = Nothing
            l_strSQLTable = Nothing
            l_strSQLConstr = Nothing
            l_strWnoTable = Nothing
            l_strCodeFlux = Nothing
            l_strTypeTrans = Nothing
        End Try
    End Sub

#End Region

End Class
