' Builds SQL text and runs it through a caller-supplied ADODB.Command to group pending transfers
' (DTSPAYVIR rows) into batches (DTSPAYREMISE rows), record status history and write report items.
' m_SetTabEnv gets an SQL fragment back from the database function DTSPAYSetTabEnv, and
' m_SetFirstRegroupment joins a given subquery as TABENV to list the distinct profile and bank
' groups of unbatched or batched transfers. m_MakeSecondLevelGroupmentUnitaryVts walks a
' caller-given query row by row. For each row it creates one remise through m_GetRemiseID, moves
' the transfer to status 6 and writes it to the report through m_DisplayListe. Every method reads
' the entity and user names inherited from BASE and shares the WriteStackTrace flag, so once that
' flag is set, later raised errors carry only their message.
Imports ADODB
Imports DTSCOMMONPAY.DTSCOMMONPAY
Imports System
Imports System.Text
Imports System.Collections.Generic
Imports col = System.Collections
Imports System.IO
Public Class ImplCONSTITUTE
    Inherits BASE

#Region "Constructeur par defaut"
    Public Sub New()
        MyBase.New()
        ' Sets the inherited m_iError field to zero after the base constructor has run.
        m_iError = 0
    End Sub
#End Region

    ''' <summary>
    ''' Only appends to the caller's StringBuilder and runs nothing. p_strSqlEnv must be a SELECT
    ''' that yields an IDTRSVIR column, because it is joined as TABENV on that column. p_strType is
    ''' inserted unquoted, so it must be a numeric literal. For example, type "1" with batch 0 adds
    ''' "VIR.VIR_TYPE= 1 and VIR.IDBATCH IS NULL". DISTINCT returns one row per IDPROFIL, BANKEMET,
    ''' VPNAME and PROFORMNAME combination.
    ''' </summary>
    Private Sub m_SetFirstRegroupment(ByVal p_strType As String, ByRef p_strSql As StringBuilder, ByVal p_strSqlEnv As String, ByVal p_lngIdBatch As Long)
        Try
            p_strSql.Append("Select distinct VIR.IDPROFIL,VIR.BANKEMET,VIR.VPNAME,PROFIL_PAY.PROFORMNAME from DTSPAYVIR VIR,DTSPAYPROFIL_PAY PROFIL_PAY,(")
            p_strSql.Append(p_strSqlEnv)
            p_strSql.Append(") TABENV where VIR.VPNAME='")
            ' Doubling single quotes keeps an entity name that contains an apostrophe inside the
            ' SQL literal.
            p_strSql.Append(Entity_Name.Replace("'", "''"))
            p_strSql.Append("' and VIR.VIR_TYPE= ")
            p_strSql.Append(p_strType)
            ' A batch id of 0 selects transfers not yet attached to any batch; any other value
            ' selects that batch only.
            If (p_lngIdBatch = 0) Then
                p_strSql.Append(" and VIR.IDBATCH IS NULL ")
            Else
                p_strSql.Append(" and VIR.IDBATCH = ")
                p_strSql.Append(p_lngIdBatch.ToString())
            End If
            p_strSql.Append(" and VIR.IDPROFIL=PROFIL_PAY.IDPROFIL AND VIR.IDTRSVIR = TABENV.IDTRSVIR")
        Catch ex As Exception
            ' The first error raised after the flag is cleared also carries the stack trace inside
            ' <!-- --> markers. Later errors send only the message. The bracketed code identifies
            ' this method.
            If (Not WriteStackTrace) Then
                WriteStackTrace = True
                RaiseComException("[11022]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[11022]" & ex.Message)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Works in two queries. First it reads the entity's REQ rule value, defaulting to "1" when no
    ''' row exists. Then it passes a WHERE clause for active debit accounts, plus the batch filter,
    ''' as a string argument to the database function DTSPAYSetTabEnv. It returns that function's
    ''' single RES value.
    ''' </summary>
    Private Function m_SetTabEnv(ByVal p_strTypeTrans As String, ByVal p_strSQL As String, ByRef p_oCmd As ADODB.Command, ByVal p_lngIdBatch As Long) As String
        Dim strReq As String = ""
        Dim oSqlCommand As StringBuilder = New StringBuilder("", 512)
        Dim oRecordset As ADODB.Recordset = Nothing
        Dim strTabEnv As String = ""
        Dim oSqlCpteCommand As StringBuilder = New StringBuilder("", 512)
        ' The result stays empty unless every query below succeeds.
        m_SetTabEnv = ""
        Try
            oSqlCommand.Append("select REQ from DTSPAYGESTION_REGLE where VPNAME='")
            oSqlCommand.Append(Entity_Name.Replace("'", "''"))
            oSqlCommand.Append("'")

            p_oCmd.CommandText = oSqlCommand.ToString
            ' The same buffer is reused for the function call below, so it is emptied once its
            ' text has been handed to the command.
            oSqlCommand.Remove(0, oSqlCommand.Length)

            oRecordset = p_oCmd.Execute()
            If (Not oRecordset.EOF) Then
                ' Only the first matching rule row is read. Its value is converted to an integer
                ' and then back to text for use as an unquoted argument.
                strReq = CInt(oRecordset.Fields("REQ").Value).ToString
            Else
                strReq = "1"
            End If
            oRecordset.Close()
            oRecordset = Nothing

            ' The clause refers to the aliases CPTE and VIR without defining them, so it is only
            ' valid inside SQL that supplies both.
            oSqlCpteCommand.Append(" WHERE")
            oSqlCpteCommand.Append(" CPTE.COMPTE_ACTIF=1")
            oSqlCpteCommand.Append(" AND CPTE.COMPTE=VIR.ACCT_FROM ")
            If (p_lngIdBatch = 0) Then
                oSqlCpteCommand.Append(" and VIR.IDBATCH IS NULL ")
            Else
                oSqlCpteCommand.Append(" and VIR.IDBATCH=")
                oSqlCpteCommand.Append(p_lngIdBatch.ToString())
            End If

            ' Dsn_FiType selects the call syntax. Type 2 adds the Oracle-style FROM DUAL, type 3
            ' uses a bare SELECT, and any other value prefixes the function with the dbo schema.
            If (Dsn_FiType = 2) Then
                oSqlCommand.Append("SELECT DTSPAYSetTabEnv(")
                oSqlCommand.Append(p_strTypeTrans)
                oSqlCommand.Append(",'")
                ' The whole clause becomes a quoted string argument, so any single quote in it is
                ' doubled.
                oSqlCommand.Append(oSqlCpteCommand.ToString.Replace("'", "''"))
                oSqlCommand.Append("',")
                oSqlCommand.Append(strReq)
                oSqlCommand.Append(",'")
                oSqlCommand.Append(Entity_Name.Replace("'", "''"))
                ' The last argument is always passed as an empty string literal.
                oSqlCommand.Append("',''")
                oSqlCommand.Append(") AS RES FROM DUAL")
                p_oCmd.CommandText = oSqlCommand.ToString
                oRecordset = p_oCmd.Execute()
                strTabEnv = CStr(oRecordset.Fields("RES").Value)
                oRecordset.Close()
                oRecordset = Nothing
            ElseIf (Dsn_FiType = 3) Then
                oSqlCommand.Append("SELECT DTSPAYSetTabEnv(")
                oSqlCommand.Append(p_strTypeTrans)
                oSqlCommand.Append(",'")
                oSqlCommand.Append(oSqlCpteCommand.ToString.Replace("'", "''"))
                oSqlCommand.Append("',")
                oSqlCommand.Append(strReq)
                oSqlCommand.Append(",'")
                oSqlCommand.Append(Entity_Name.Replace("'", "''"))
                oSqlCommand.Append("',''")
                oSqlCommand.Append(") AS RES ")
                p_oCmd.CommandText = oSqlCommand.ToString
                oRecordset = p_oCmd.Execute()
                strTabEnv = CStr(oRecordset.Fields("RES").Value)
                oRecordset.Close()
                oRecordset = Nothing
            Else
                oSqlCommand.Append("SELECT dbo.DTSPAYSetTabEnv(")
                oSqlCommand.Append(p_strTypeTrans)
                oSqlCommand.Append(",'")
                oSqlCommand.Append(oSqlCpteCommand.ToString.Replace("'", "''"))
                oSqlCommand.Append("',")
                oSqlCommand.Append(strReq)
                oSqlCommand.Append(",'")
                oSqlCommand.Append(Entity_Name.Replace("'", "''"))
                oSqlCommand.Append("',''")
                oSqlCommand.Append(") AS RES ")
                p_oCmd.CommandText = oSqlCommand.ToString
                oRecordset = p_oCmd.Execute()
                strTabEnv = CStr(oRecordset.Fields("RES").Value)
                oRecordset.Close()
                oRecordset = Nothing
            End If
            m_SetTabEnv = strTabEnv
        Catch ex As Exception
            ' Hands any open recordset to FreeDbContext before raising error 11012.
            FreeDbContext(oRecordset, Nothing, Nothing, 0)
            If (Not WriteStackTrace) Then
                WriteStackTrace = True
                RaiseComException("[11012]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[11012]" & ex.Message)
            End If
        Finally
            oSqlCommand = Nothing
            oSqlCpteCommand = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Inserts a new DTSPAYREMISE row and returns its database-generated IDREMISE through
    ''' p_strIDRemise. Because the generated key is not returned by the insert, the row is found
    ''' again by entity, user, creation timestamp and a random number. A status-2 history row is
    ''' then added for it. The optional arguments are inserted unquoted, so they must already be SQL
    ''' literals.
    ''' </summary>
    Private Sub m_GetRemiseID(ByRef p_oCmd As ADODB.Command, _
             ByRef p_strIDRemise As String, _
             ByVal p_strTypeVir As String, _
             ByVal p_strStatusVir As String, _
             Optional ByVal p_strTypeDebit As String = "", _
             Optional ByVal p_strMonoDate As String = "", _
             Optional ByVal p_strMonoDevise As String = "")
        Dim oSQLCmd As StringBuilder = New StringBuilder("", 1024)
        Dim dtSystemDateTime As DateTime = New System.DateTime
        Dim oRandom As Random = New Random()
        Dim dateString As String
        Dim strRandom As String
        Dim oRecordset As ADODB.Recordset = Nothing
        Dim strNameRemise As StringBuilder = New StringBuilder("", 50)

        Try
            dtSystemDateTime = System.DateTime.Now
            ' The label is "BE", then a two-letter code for the transfer type, then a 12-digit
            ' yyMMddHHmmss timestamp. Type "2" gives "BEDO" followed by the digits. An unknown
            ' type gives "BE" followed by the digits.
            strNameRemise.Append("BE")

            If (String.Compare(p_strTypeVir, "1") = 0) Then
                strNameRemise.Append("TR")
            ElseIf (String.Compare(p_strTypeVir, "2") = 0) Then
                strNameRemise.Append("DO")
            ElseIf (String.Compare(p_strTypeVir, "3") = 0) Then
                strNameRemise.Append("IN")
            ElseIf (String.Compare(p_strTypeVir, "4") = 0) Then
                strNameRemise.Append("CO")
            ElseIf (String.Compare(p_strTypeVir, "5") = 0) Then
                strNameRemise.Append("CH")
            ElseIf (String.Compare(p_strTypeVir, "6") = 0) Then
                strNameRemise.Append("DD")
            End If

            strNameRemise.Append(dtSystemDateTime.ToString("yyMMddHHmmss"))
            ' Produces an ODBC timestamp escape such as {ts '...'} in invariant culture. The same
            ' string is used in both the insert and the lookup, so the stored and searched values
            ' match to the second.
            dateString = dtSystemDateTime.ToString("{\t\s \'yyyy-MM-dd HH:mm:ss\'}", System.Globalization.DateTimeFormatInfo.InvariantInfo)
            dtSystemDateTime = Nothing

            Dim intRndNumber As Integer
            ' The upper bound is the generator's hash code with the sign bit masked off, so it is
            ' never negative. The result lies from 0 to one below that bound, and is 0 when the
            ' bound is 0.
            intRndNumber = oRandom.Next(oRandom.GetHashCode And Integer.MaxValue)
            strRandom = intRndNumber.ToString()
            oRandom = Nothing

            'Insertion de la remise
            oSQLCmd.Append("insert into DTSPAYREMISE (VPNAME,VUNAME,FULLVUNAME,LIB_REMISE,REC_DATE")
            ' Optional columns are named only when their value is non-empty. The values are
            ' appended in the same order further down, which keeps the column list and the value
            ' list aligned.
            If (Not String.IsNullOrEmpty(p_strTypeDebit)) Then
                oSQLCmd.Append(",TYPE_DEBIT")
            End If
            If (Not String.IsNullOrEmpty(p_strMonoDate)) Then
                oSQLCmd.Append(",MONODATE")
            End If
            If (Not String.IsNullOrEmpty(p_strMonoDevise)) Then
                oSQLCmd.Append(",MONODEVISE")
            End If
            oSQLCmd.Append(",VIR_TYPE,STATUS,DATE_TIME_CREAT,RANDOM) values ('")
            oSQLCmd.Append(Entity_Name.Replace("'", "''"))
            oSQLCmd.Append("','")
            oSQLCmd.Append(User_Name.Replace("'", "''"))
            ' The N prefix makes the full user name a Unicode literal.
            oSQLCmd.Append("',N'")
            oSQLCmd.Append(FullUser_Name.Replace("'", "''"))
            oSQLCmd.Append("','")
            oSQLCmd.Append(strNameRemise.ToString)
            oSQLCmd.Append("',")
            oSQLCmd.Append("{fn now()},")
            If (Not String.IsNullOrEmpty(p_strTypeDebit)) Then
                oSQLCmd.Append(p_strTypeDebit)
                oSQLCmd.Append(",")
            End If
            If (Not String.IsNullOrEmpty(p_strMonoDate)) Then
                oSQLCmd.Append(p_strMonoDate)
                oSQLCmd.Append(",")
            End If
            If (Not String.IsNullOrEmpty(p_strMonoDevise)) Then
                oSQLCmd.Append(p_strMonoDevise)
                oSQLCmd.Append(",")
            End If
            oSQLCmd.Append(p_strTypeVir)
            oSQLCmd.Append(",")
            oSQLCmd.Append(p_strStatusVir)
            oSQLCmd.Append(",")
            oSQLCmd.Append(dateString)
            oSQLCmd.Append(",")
            oSQLCmd.Append(strRandom)
            oSQLCmd.Append(")")

            p_oCmd.CommandText = oSQLCmd.ToString
            oSQLCmd.Remove(0, oSQLCmd.Length)

            p_oCmd.Execute()

            'Recupération de l'identifiant remise
            oSQLCmd.Append("Select IDREMISE from DTSPAYREMISE REMISE where VPNAME='")
            oSQLCmd.Append(Entity_Name.Replace("'", "''"))
            oSQLCmd.Append("' and VUNAME='")
            oSQLCmd.Append(User_Name.Replace("'", "''"))
            oSQLCmd.Append("' and DATE_TIME_CREAT=")
            oSQLCmd.Append(dateString)
            oSQLCmd.Append(" and RANDOM=")
            oSQLCmd.Append(strRandom)

            p_oCmd.CommandText = oSQLCmd.ToString
            oSQLCmd.Remove(0, oSQLCmd.Length)

            oRecordset = p_oCmd.Execute()
            ' When the lookup finds no row, p_strIDRemise keeps whatever value the caller passed
            ' in. Only the first matching row is read.
            If (Not oRecordset.EOF) Then
                p_strIDRemise = oRecordset.Fields("IDREMISE").Value.ToString
            End If
            oRecordset.Close()
            oRecordset = Nothing

            'Alimentation du status remise
            oSQLCmd.Append(" INSERT INTO DTSPAYSTATUS_REMISE (IDREMISE,STATUS,STATUS_DATE,STATUS_VUNAME,STATUS_FULLVUNAME) VALUES  (")
            oSQLCmd.Append(p_strIDRemise)
            oSQLCmd.Append(",2,{fn now()},'")
            oSQLCmd.Append(User_Name.Replace("'", "''"))
            oSQLCmd.Append("',N'")
            oSQLCmd.Append(FullUser_Name.Replace("'", "''"))
            oSQLCmd.Append("')")
            p_oCmd.CommandText = oSQLCmd.ToString
            p_oCmd.Execute()

            strNameRemise = Nothing

        Catch ex As Exception
            strNameRemise = Nothing
            oSQLCmd = Nothing
            dtSystemDateTime = Nothing
            oRandom = Nothing
            FreeDbContext(oRecordset, Nothing, Nothing, 0)
            If (Not WriteStackTrace) Then
                WriteStackTrace = True
                RaiseComException("[11011]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[11011]" & ex.Message)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Writes one &lt;item&gt; element per DTSPAYVIR row whose IDTRSVIR equals p_strRefToAdd. It
    ''' does nothing when there is no writer or when Gen_Rpt is false. Types vdom, vint, vcom and
    ''' vts report the PAYE column as the name. Types chq and prelev report BENEF_NAME instead.
    ''' </summary>
    Private Sub m_DisplayListe(ByVal p_strVirType As String, ByRef p_oCmd As ADODB.Command, ByVal p_strRefToAdd As String, ByRef p_oRptFile As System.IO.StreamWriter)
        Dim strSQLCmd As StringBuilder = New StringBuilder("", 2048)
        Dim oCurrency As SERVEROBRLib.Currency = New SERVEROBRLib.Currency
        Dim oRecordset As ADODB.Recordset = Nothing

        Try
            If p_oRptFile Is Nothing Then Exit Sub
            If Not Gen_Rpt Then Exit Sub

            If (String.Compare(p_strVirType, "vdom") = 0 _
            Or String.Compare(p_strVirType, "vint") = 0 _
            Or String.Compare(p_strVirType, "vcom") = 0 _
            Or String.Compare(p_strVirType, "vts") = 0) Then
                strSQLCmd.Append("select IDTRSVIR,REFERENCE,OP_DATE,AMOUNT,CURRENCY_AMOUNT,ACCT_FROM,PAYE,VIR.IDREMISE from DTSPAYVIR VIR where IDTRSVIR = ")
            ElseIf (String.Compare(p_strVirType, "chq") = 0 _
           OrElse String.Compare(p_strVirType, "prelev") = 0) Then
                strSQLCmd.Append("select IDTRSVIR,REFERENCE,OP_DATE,AMOUNT,CURRENCY_AMOUNT,ACCT_FROM,BENEF_NAME,VIR.IDREMISE from DTSPAYVIR VIR where IDTRSVIR = ")
            End If
            ' The id is appended unquoted, so it must be a numeric IDTRSVIR value.
            strSQLCmd.Append(p_strRefToAdd.ToString())
            If (String.Compare(p_strVirType, "vdom") = 0 _
            Or String.Compare(p_strVirType, "vint") = 0 _
            Or String.Compare(p_strVirType, "vcom") = 0 _
            Or String.Compare(p_strVirType, "vts") = 0) Then
                strSQLCmd.Append(" order by OP_DATE,CURRENCY_AMOUNT,AMOUNT,ACCT_FROM,REFERENCE,PAYE")
            ElseIf (String.Compare(p_strVirType, "chq") = 0 _
           OrElse String.Compare(p_strVirType, "prelev") = 0) Then
                strSQLCmd.Append(" order by OP_DATE,CURRENCY_AMOUNT,AMOUNT,ACCT_FROM,REFERENCE,BENEF_NAME")
            End If
            p_oCmd.CommandText = strSQLCmd.ToString
            oRecordset = p_oCmd.Execute()

            While (Not oRecordset.EOF)
                p_oRptFile.Write("<item><id>")
                p_oRptFile.Write(oRecordset.Fields("IDTRSVIR").Value.ToString())
                p_oRptFile.Write("</id>")
                ' CDATA sections hold the free-text reference and name, so characters such as < or
                ' & in them do not break the markup.
                p_oRptFile.Write("<ref><![CDATA[")
                p_oRptFile.Write(oRecordset.Fields("REFERENCE").Value.ToString())
                p_oRptFile.Write("]]></ref>")
                p_oRptFile.Write("<date>")
                ' An empty date writes an empty <date> element. Locale &H409 (English, United
                ' States) gets MM/dd/yyyy, and every other locale gets dd/MM/yyyy.
                If (Not String.IsNullOrEmpty(oRecordset.Fields("OP_DATE").Value.ToString())) Then
                    If (Me.GetThreadLocale = &H409) Then
                        p_oRptFile.Write(CDate(oRecordset.Fields("OP_DATE").Value.ToString()).ToString("MM/dd/yyyy"))
                    Else
                        p_oRptFile.Write(CDate(oRecordset.Fields("OP_DATE").Value.ToString()).ToString("dd/MM/yyyy"))
                    End If
                End If
                p_oRptFile.Write("</date>")
                p_oRptFile.Write("<cur>")
                p_oRptFile.Write(oRecordset.Fields("CURRENCY_AMOUNT").Value.ToString())
                p_oRptFile.Write("</cur>")
                p_oRptFile.Write("<a>")
                ' The stored amount is converted with AmountToDbl and rounded to three decimals,
                ' for example 1234.56789 becomes 1234.568. It is then formatted for the row's
                ' currency code by FormatIsoAmount.
                p_oRptFile.Write(oCurrency.FormatIsoAmount(oRecordset.Fields("CURRENCY_AMOUNT").Value.ToString, Math.Round(Me.AmountToDbl(oRecordset.Fields("AMOUNT").Value.ToString()), 3)))
                p_oRptFile.Write("</a>")
                p_oRptFile.Write("<acc>")
                ' Surrounding spaces are trimmed from the account number.
                p_oRptFile.Write(oRecordset.Fields("ACCT_FROM").Value.ToString().Trim())
                p_oRptFile.Write("</acc>")
                If (String.Compare(p_strVirType, "vdom") = 0 _
                Or String.Compare(p_strVirType, "vint") = 0 _
                Or String.Compare(p_strVirType, "vcom") = 0 _
                Or String.Compare(p_strVirType, "vts") = 0) Then
                    p_oRptFile.Write("<n><![CDATA[")
                    p_oRptFile.Write(oRecordset.Fields("PAYE").Value.ToString())
                    p_oRptFile.Write("]]></n>")
                ElseIf (String.Compare(p_strVirType, "chq") = 0 _
                   OrElse String.Compare(p_strVirType, "prelev") = 0) Then
                    p_oRptFile.Write("<n><![CDATA[")
                    p_oRptFile.Write(oRecordset.Fields("BENEF_NAME").Value.ToString())
                    p_oRptFile.Write("]]></n>")
                End If
                p_oRptFile.Write("<idrm>")
                p_oRptFile.Write(oRecordset.Fields("IDREMISE").Value.ToString())
                p_oRptFile.Write("</idrm>")
                p_oRptFile.Write("</item>")
                oRecordset.MoveNext()
            End While
            oRecordset.Close()
            oRecordset = Nothing

            strSQLCmd = Nothing
            oCurrency = Nothing

        Catch ex As Exception
            FreeDbContext(oRecordset, Nothing, Nothing, 0)
            strSQLCmd = Nothing
            oCurrency = Nothing
            If (Not WriteStackTrace) Then
                WriteStackTrace = True
                RaiseComException("[11002]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[11002]" & ex.Message)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Runs p_strSqlSortRemise, which must return an IDTRSVIR column. Each returned transfer gets a
    ''' remise of its own, so no two rows share one. For each row it creates the remise, updates the
    ''' transfer, records its status history and writes its report item. p_iCompteurRemise is
    ''' incremented once per row, so the caller's counter grows by the number of remises created.
    ''' </summary>
    Private Sub m_MakeSecondLevelGroupmentUnitaryVts(ByRef p_oCmd As ADODB.Command, ByVal p_strSqlSortRemise As String, ByRef p_iCompteurRemise As Integer, ByRef p_oRptFile As System.IO.StreamWriter)
        Dim oRecordset As ADODB.Recordset = Nothing
        Dim oSql As StringBuilder = New StringBuilder("", 1024)
        Try
            Dim strIdTrs As String
            ' Declared once outside the loop. Each m_GetRemiseID call overwrites it when its
            ' lookup finds the new row.
            Dim strIdRemise As String = ""
            p_oCmd.CommandText = p_strSqlSortRemise
            oRecordset = p_oCmd.Execute()
            While (Not oRecordset.EOF)
                strIdTrs = oRecordset.Fields("IDTRSVIR").Value.ToString
                ' Type "1" produces a label starting with "BETR", and the remise is created with
                ' status 2.
                m_GetRemiseID(p_oCmd, strIdRemise, "1", "2", "", "", "")
                p_iCompteurRemise = p_iCompteurRemise + 1
                oSql.Append("update DTSPAYVIR set STATUS=6,STATUS_DATE={fn now()},IDREMISE=")
                oSql.Append(strIdRemise)
                oSql.Append(",STATUS_VUNAME='")
                oSql.Append(User_Name.Replace("'", "''"))
                oSql.Append("',STATUS_FULLVUNAME=N'")
                oSql.Append(FullUser_Name.Replace("'", "''"))
                oSql.Append("' where VPNAME='")
                oSql.Append(Entity_Name.Replace("'", "''"))
                ' Limiting the update to VIR_TYPE=1 and the entity keeps it to transfers of the
                ' same type as the remise just created.
                oSql.Append("' and VIR_TYPE=1 and IDTRSVIR=")
                oSql.Append(strIdTrs)
                p_oCmd.CommandText = oSql.ToString
                oSql.Remove(0, oSql.Length)
                p_oCmd.Execute()
                ' Adds a status-6 history entry for the transfer in DTSPAYSTATUS_VIR through the
                ' inherited UpdateTableStatus.
                Call Me.UpdateTableStatus(p_oCmd, strIdTrs, "6", Me.User_Name, Me.FullUser_Name, "", "", "", "", "", "DTSPAYSTATUS_VIR", "")
                ' Passing "vts" makes the report item use the PAYE column as the name.
                Call m_DisplayListe("vts", p_oCmd, strIdTrs, p_oRptFile)
                oRecordset.MoveNext()
            End While
            oRecordset.Close()
            oRecordset = Nothing
            oSql = Nothing
        Catch ex As Exception
            oSql = Nothing
            FreeDbContext(oRecordset, Nothing, Nothing, 0)
            If (Not WriteStackTrace) Then
                WriteStackTrace = True
                RaiseComException("[11013]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[11013]" & ex.Message)
            End If
        End Try
    End Sub

End Class
