' Builds SQL text and runs it through ADODB to add, delete, list and view rows of the PAYREGLERET
' and PAYREGLEREP rule tables, each row tied to the current Entity_Name through its VPNAME column.
' Each public method opens its own client-cursor connection on Dsn_Fi, prepares the command with
' InitCommand and InitConnection, runs its statements, then releases the command and closes the
' connection. On error it passes whatever it holds to FreeDbContext and re-raises through
' RaiseComException with its own numeric tag. String values are written as N'...' literals with
' single quotes doubled, numeric values pass through CLng, and request items that are absent
' become SQL null in inserts. ImplViewRegleRep hands its open command to m_ViewRegleRepMod, so the
' MOD lookup runs on the same connection.
Option Strict Off
Option Explicit On

Imports System.Text
Imports System
Imports System.Data.SqlClient
Imports Sage.fcs.client
Imports System.Math
Imports ADODB

Public Class ImplRTRANSACTIONS
    Inherits BASE

	''' <summary>
	''' Inserts one PAYREGLERET row from request items. The VALUES list must line up with the column
	''' list, so each branch appends its value or values followed by a comma, except the final alert
	''' message.
	''' </summary>
	Public Sub ImplCreaRegRetrait(ByRef p_oValues As RequestData)
		Dim m_cnX As ADODB.Connection = New ADODB.Connection
		Dim m_cmX As ADODB.Command = New ADODB.Command
		Dim m_strSql As New System.Text.StringBuilder("", 2 * 2048)

		Try

			Call InitCommand(m_cmX, True)

			m_cnX.CursorLocation = ADODB.CursorLocationEnum.adUseClient
			m_cnX.Open(Dsn_Fi)
			Call InitConnection(m_cnX)

			m_cmX.ActiveConnection = m_cnX

			m_strSql.Append("INSERT INTO PAYREGLERET (BANK, MOTIFINC, TYPEINC, FLAG_MODE_RET, OPTION_MODE_RET, VPNAME, ALERTFLAG, ALERTDEST, ALERTOBJ, ALERTMESS) values (")

			' An item that is Nothing becomes SQL null. Otherwise its text is quoted as a Unicode
			' literal with embedded quotes doubled, so O'Neil is written as N'O''Neil'.
			If p_oValues.Item("BANK") Is Nothing Then
				m_strSql.Append("null,")
			Else
				m_strSql.Append("N'")
				m_strSql.Append(p_oValues.Item("BANK").ToString.Replace("'", "''"))
				m_strSql.Append("',")
			End If

			If p_oValues.Item("MOTIFINC") Is Nothing Then
				m_strSql.Append("null,")
			Else
				m_strSql.Append("N'")
				m_strSql.Append(p_oValues.Item("MOTIFINC").ToString.Replace("'", "''"))
				m_strSql.Append("',")
			End If

			If p_oValues.Item("TYPEINC") Is Nothing Then
				m_strSql.Append("null,")
			Else
				' CLng turns the text into a Long before it is appended. "12" is written as 12,
				' and non-numeric text throws and goes to the Catch.
				m_strSql.Append(CLng(p_oValues.Item("TYPEINC").ToString))
				m_strSql.Append(",")
			End If

			' FLAG_MODE_RET fills two columns. A missing value or exactly "0" writes 0 and a null
			' OPTION_MODE_RET. Any other value writes 1 followed by OPTION_MODE_RET through CLng,
			' or null if that item is absent. For example, flag "1" with option "3" appends
			' "1,3,".
			If p_oValues.Item("FLAG_MODE_RET") Is Nothing Then
				m_strSql.Append("0,null,")
			Else
				If String.Compare(p_oValues.Item("FLAG_MODE_RET").ToString, "0") = 0 Then
					m_strSql.Append("0,null,")
				Else
					m_strSql.Append("1,")

					If p_oValues.Item("OPTION_MODE_RET") Is Nothing Then
						m_strSql.Append("null,")
					Else
						m_strSql.Append(CLng(p_oValues.Item("OPTION_MODE_RET").ToString))
						m_strSql.Append(",")
					End If
				End If
			End If

			' VPNAME always takes Entity_Name. The deletes and selects below filter on the same
			' value.
			m_strSql.Append("'")
			m_strSql.Append(Entity_Name)
			m_strSql.Append("',")

			' ALTREGTRAITFLAG drives the last four columns. A missing value or "0" writes
			' ALERTFLAG 0 and three nulls. Otherwise it writes 1 followed by destination, object
			' and message from the ALTREGTRAIT items, each of which may be null. The message
			' branch adds no comma because the closing parenthesis comes next.
			If p_oValues.Item("ALTREGTRAITFLAG") Is Nothing Then
				m_strSql.Append("0,null,null,null")

			Else
				If String.Compare(p_oValues.Item("ALTREGTRAITFLAG").ToString, "0") = 0 Then
					m_strSql.Append("0,null,null,null")

				Else
					m_strSql.Append("1,")

					If p_oValues.Item("ALTREGTRAITDEST_AL") Is Nothing Then
						m_strSql.Append("null,")
					Else
						m_strSql.Append("N'")
						m_strSql.Append(p_oValues.Item("ALTREGTRAITDEST_AL").ToString.Replace("'", "''"))
						m_strSql.Append("',")
					End If

					If p_oValues.Item("ALTREGTRAITOBJECT") Is Nothing Then
						m_strSql.Append("null,")
					Else
						m_strSql.Append("N'")
						m_strSql.Append(p_oValues.Item("ALTREGTRAITOBJECT").ToString.Replace("'", "''"))
						m_strSql.Append("',")
					End If

					If p_oValues.Item("ALTREGTRAITMSG") Is Nothing Then
						m_strSql.Append("null")
					Else
						m_strSql.Append("N'")
						m_strSql.Append(p_oValues.Item("ALTREGTRAITMSG").ToString.Replace("'", "''"))
						m_strSql.Append("'")
					End If

				End If

			End If

			m_strSql.Append(")")

			m_cmX.CommandText = m_strSql.ToString

			' adExecuteNoRecords tells ADO the statement returns no rows, so no recordset is
			' built.
			m_cmX.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
			m_strSql.Remove(0, m_strSql.Length)

			' On success the command is dropped and the connection closed here. The Catch hands
			' the same objects to FreeDbContext instead, because an exception can leave them open.
			m_cmX = Nothing
			m_cnX.Close()
			m_cnX = Nothing

		Catch e As Exception

			' The first error, raised while WriteStackTrace is False, carries the stack trace
			' inside an HTML comment. Setting the flag makes later errors carry only the tag and
			' the message.
			Call FreeDbContext(Nothing, m_cmX, m_cnX, 0)
			If Not WriteStackTrace Then
				WriteStackTrace = True
				Call RaiseComException("[30509]" & e.Message & "<!--" & e.StackTrace & "-->")
			Else
				Call RaiseComException("[30509]" & e.Message())
			End If

		Finally

			m_strSql = Nothing

		End Try

	End Sub

	''' <summary>
	''' Deletes the PAYREGLERET rows that match BANK, MOTIFINC, TYPEINC and the current entity.
	''' Convert.ToString turns a missing item into an empty string, so an absent BANK is matched
	''' against N''. An absent TYPEINC makes CLng("") throw.
	''' </summary>
	Public Sub ImplDelRegRetraitUnit(ByRef p_oValues As RequestData)
		Dim m_strSql As New System.Text.StringBuilder("", 1024)
		Dim m_cnX As ADODB.Connection = New ADODB.Connection
		Dim m_cmX As ADODB.Command = New ADODB.Command

		Try
			Call InitCommand(m_cmX, True)

			m_cnX.CursorLocation = ADODB.CursorLocationEnum.adUseClient
			m_cnX.Open(Dsn_Fi)
			Call InitConnection(m_cnX)

			m_cmX.ActiveConnection = m_cnX

			m_strSql.Append("DELETE FROM PAYREGLERET WHERE ")

			m_strSql.Append("PAYREGLERET.BANK = N'")
			m_strSql.Append(Convert.ToString(p_oValues.Item("BANK")).Replace("'", "''"))
			m_strSql.Append("'")
			m_strSql.Append(" AND PAYREGLERET.MOTIFINC = N'")
			m_strSql.Append(Convert.ToString(p_oValues.Item("MOTIFINC")).Replace("'", "''"))
			m_strSql.Append("'")
			m_strSql.Append(" AND PAYREGLERET.TYPEINC = ")
			m_strSql.Append(CLng(Convert.ToString(p_oValues.Item("TYPEINC"))))
			m_strSql.Append(" AND PAYREGLERET.VPNAME = '")
			m_strSql.Append(Entity_Name)
			m_strSql.Append("'")

			m_cmX.CommandText = m_strSql.ToString
			' The builder is cleared once its text has been copied into CommandText. The command
			' keeps its own string.
			m_strSql.Remove(0, m_strSql.Length)
			m_cmX.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

			m_cmX = Nothing
			m_cnX.Close()
			m_cnX = Nothing

		Catch e As Exception
			Call FreeDbContext(Nothing, m_cmX, m_cnX, 0)
			If Not WriteStackTrace Then
				WriteStackTrace = True
				Call RaiseComException("[30510]" & e.Message & "<!--" & e.StackTrace & "-->")
			Else
				Call RaiseComException("[30510]" & e.Message())
			End If
		Finally
			m_strSql = Nothing
		End Try

	End Sub
	''' <summary>
	''' Returns one page of the entity's PAYREGLEREP rules as XML. The page starts with the
	''' GetPagination output, built from the COUNT query, followed by a lstreglerep element with one
	''' row element per record. LimitSql receives the full ordered SELECT along with the page size,
	''' the current page and Dsn_FiType.
	''' </summary>
	Public Function ImplListRegleRep(ByVal p_strCurrentPage As String, ByVal p_strPageSize As String) As String

		Dim m_cnX As ADODB.Connection = New ADODB.Connection
		Dim m_cmX As ADODB.Command = New ADODB.Command
		Dim m_strSql As New System.Text.StringBuilder("", 2 * 512)
		Dim m_rs As ADODB.Recordset = Nothing
		Dim m_strXml As New System.Text.StringBuilder("", 2 * 2048)
		Dim m_strXmlCount As New System.Text.StringBuilder("", 2 * 512)

		ImplListRegleRep = ""

		Try
			Call InitCommand(m_cmX, True)

			m_cnX.CursorLocation = ADODB.CursorLocationEnum.adUseClient
			m_cnX.Open(Dsn_Fi)
			Call InitConnection(m_cnX)

			m_cmX.ActiveConnection = m_cnX

			m_strXmlCount.Append("SELECT COUNT(*) AS NUMELMNT FROM PAYREGLEREP WHERE PAYREGLEREP.VPNAME = '")
			m_strXmlCount.Append(Entity_Name)
			m_strXmlCount.Append("'")

			' The LEFT OUTER JOIN keeps rules whose BANK has no ENTITE row, and NOM is null for
			' those rules. Ordering by BANK gives paging a fixed order.
			m_strSql.Append("SELECT ENTITE.NOM,PAYREGLEREP.BANK,PAYREGLEREP.RSTATUS,PAYREGLEREP.SEQINIT,PAYREGLEREP.SEQREP FROM PAYREGLEREP LEFT OUTER JOIN ENTITE ON ENTITE.VPNAME = PAYREGLEREP.BANK WHERE PAYREGLEREP.VPNAME = '")
			m_strSql.Append(Entity_Name)
			m_strSql.Append("' ORDER BY PAYREGLEREP.BANK ASC")

			' GetPagination gets m_cmX and the count SQL. CommandText is set to the paged select
			' only after that call returns, so one command serves both queries.
			m_strXml.Append(GetPagination(p_strCurrentPage, p_strPageSize, m_strXmlCount.ToString, m_cmX, ""))
			m_cmX.CommandText = LimitSql(m_strSql.ToString, p_strPageSize, p_strCurrentPage, Dsn_FiType)
			m_strSql.Remove(0, m_strSql.Length)

			m_strXml.Append("<lstreglerep>")
			m_rs = m_cmX.Execute()

			' A page with no rows still yields an empty lstreglerep element.
			If Not (m_rs.EOF) Then
				Do While Not (m_rs.EOF)
					m_strXml.Append("<row>")
					Call DbDataBinding(m_strXml, m_rs, False, False)
					m_strXml.Append("</row>")
					m_rs.MoveNext()
				Loop
			End If

			m_rs.Close()
			m_rs = Nothing
			m_strXml.Append("</lstreglerep>")

			m_cmX = Nothing
			m_cnX.Close()
			m_cnX = Nothing

			' The result is assigned only after every step has succeeded, so after a failure it
			' stays "".
			ImplListRegleRep = m_strXml.ToString

		Catch e As Exception
			Call FreeDbContext(m_rs, m_cmX, m_cnX, 0)
			If Not WriteStackTrace Then
				WriteStackTrace = True
				Call RaiseComException("[30511]" & e.Message & "<!--" & e.StackTrace & "-->")
			Else
				Call RaiseComException("[30511]" & e.Message())
			End If
		Finally
			m_strSql = Nothing
			m_strXmlCount = Nothing
		End Try
	End Function
	''' <summary>
	''' Builds the XML for a rule form. It echoes PG_CUR and PG_NB, escaped with
	''' SecurityElement.Escape, then lists candidate banks under a bank element, then appends the
	''' command. "ADD" and "MOD" are matched exactly and case-sensitively. Any other value adds no
	''' cmd element and no rule data.
	''' </summary>
	Public Function ImplViewRegleRep(ByVal p_strCmd As String, ByRef p_oValues As RequestData) As String

		Dim m_strRequest As New System.Text.StringBuilder("", 2 * 2048)
		Dim m_cnX As ADODB.Connection = New ADODB.Connection
		Dim m_cmX As ADODB.Command = New ADODB.Command
		Dim m_strSql As New System.Text.StringBuilder("", 2 * 512)
		Dim m_rs As ADODB.Recordset = Nothing

		ImplViewRegleRep = ""

		Try

			Call InitCommand(m_cmX, True)

			m_cnX.CursorLocation = ADODB.CursorLocationEnum.adUseClient
			m_cnX.Open(Dsn_Fi)
			Call InitConnection(m_cnX)

			m_cmX.ActiveConnection = m_cnX

			If p_oValues.Item("PG_CUR") IsNot Nothing Then
				m_strRequest.Append("<pgcur>")
				m_strRequest.Append(System.Security.SecurityElement.Escape(Convert.ToString(p_oValues.Item("PG_CUR"))))
				m_strRequest.Append("</pgcur>")
			End If

			If p_oValues.Item("PG_NB") IsNot Nothing Then
				m_strRequest.Append("<pgnb>")
				m_strRequest.Append(System.Security.SecurityElement.Escape(Convert.ToString(p_oValues.Item("PG_NB"))))
				m_strRequest.Append("</pgnb>")
			End If

			' A candidate bank is an ENTITE row whose VPNAME, right-trimmed, equals the
			' right-trimmed CODEAGENCE of one of this entity's PROFIL_PAY rows with TYPETRANS 6.
			' DISTINCT removes duplicates when several profiles point to one agency. {fn rtrim} is
			' ODBC scalar-function syntax.
			m_strSql.Append("select distinct ENTITE.NOM,ENTITE.VPNAME from PROFIL_PAY,ENTITE WHERE {fn rtrim(PROFIL_PAY.CODEAGENCE)} = {fn rtrim(ENTITE.VPNAME)} AND PROFIL_PAY.VPNAME = '")
			m_strSql.Append(Entity_Name)
			m_strSql.Append("' AND PROFIL_PAY.TYPETRANS = 6")
			m_cmX.CommandText = m_strSql.ToString
			m_strSql.Remove(0, m_strSql.Length)

			m_rs = m_cmX.Execute()
			m_strRequest.Append("<bank>")
			If Not m_rs.EOF Then
				Do While Not (m_rs.EOF)
					m_strRequest.Append("<row>")
					Call DbDataBinding(m_strRequest, m_rs, False, False)
					m_strRequest.Append("</row>")
					m_rs.MoveNext()
				Loop
			End If
			m_strRequest.Append("</bank>")

			m_rs.Close()
			m_rs = Nothing

			If String.Compare(p_strCmd, "ADD") = 0 Then
				m_strRequest.Append("<cmd>ADD</cmd>")
			ElseIf String.Compare(p_strCmd, "MOD") = 0 Then
				' For MOD, the fields of the existing rule are appended before the cmd tag. The
				' call reuses m_cmX and its open connection, so it must run before m_cmX is
				' released below.
				Call m_ViewRegleRepMod(m_strRequest, p_oValues, m_cmX)
				m_strRequest.Append("<cmd>MOD</cmd>")
			End If

			m_cmX = Nothing
			m_cnX.Close()
			m_cnX = Nothing

			ImplViewRegleRep = m_strRequest.ToString

		Catch e As Exception
			Call FreeDbContext(m_rs, m_cmX, m_cnX, 0)
			If Not WriteStackTrace Then
				WriteStackTrace = True
				Call RaiseComException("[30512]" & e.Message & "<!--" & e.StackTrace & "-->")
			Else
				Call RaiseComException("[30512]" & e.Message())
			End If
		Finally
			m_strSql = Nothing
		End Try

	End Function
	''' <summary>
	''' Loads the one PAYREGLEREP rule identified by BANK and RSTATUS for the entity and binds it
	''' into p_strXml without a row wrapper. When nothing matches, nothing is appended. It
	''' overwrites the caller's CommandText, and its Catch frees only its own recordset, leaving the
	''' command and connection to the caller.
	''' </summary>
	Private Sub m_ViewRegleRepMod(ByRef p_strXml As System.Text.StringBuilder, ByRef p_oValues As RequestData, ByRef p_oCmd As ADODB.Command)

		Dim m_strFilter As New System.Text.StringBuilder("", 2 * 512)
		Dim m_rs As ADODB.Recordset = Nothing

		Try
			m_strFilter.Append("SELECT ENTITE.NOM,PAYREGLEREP.BANK,PAYREGLEREP.RSTATUS,PAYREGLEREP.SEQINIT,PAYREGLEREP.SEQREP FROM PAYREGLEREP LEFT OUTER JOIN ENTITE ON ENTITE.VPNAME = PAYREGLEREP.BANK")
			m_strFilter.Append(" WHERE ")

			m_strFilter.Append(" PAYREGLEREP.BANK = N'")
			m_strFilter.Append(Convert.ToString(p_oValues.Item("BANK")).Replace("'", "''"))
			m_strFilter.Append("' AND PAYREGLEREP.RSTATUS = ")
			' RSTATUS goes through CLng, so a missing or non-numeric status raises through this
			' Catch with tag 30513.
			m_strFilter.Append(CLng(Convert.ToString(p_oValues.Item("RSTATUS"))))
			m_strFilter.Append(" AND PAYREGLEREP.VPNAME = '")
			m_strFilter.Append(Entity_Name)
			m_strFilter.Append("'")

			p_oCmd.CommandText = m_strFilter.ToString
			m_strFilter.Remove(0, m_strFilter.Length)

			m_rs = p_oCmd.Execute()

			If Not (m_rs.EOF) Then
				Call DbDataBinding(p_strXml, m_rs, False, False)
			End If

			m_rs.Close()
			m_rs = Nothing

		Catch e As Exception
			Call FreeDbContext(m_rs, Nothing, Nothing, 0)
			If Not WriteStackTrace Then
				WriteStackTrace = True
				Call RaiseComException("[30513]" & e.Message & "<!--" & e.StackTrace & "-->")
			Else
				Call RaiseComException("[30513]" & e.Message())
			End If
		Finally
			m_strFilter = Nothing
		End Try

	End Sub
	''' <summary>
	''' Inserts one PAYREGLEREP row: BANK as a Unicode literal, RSTATUS, SEQINIT and SEQREP through
	''' CLng, missing items as null, and VPNAME from Entity_Name. For example, BANK "B1", RSTATUS
	''' "2", no SEQINIT and SEQREP "5" give values (N'B1',2,null,5,'entity').
	''' </summary>
	Public Sub ImplCreaRegleRep(ByRef p_oValues As RequestData)
		Dim m_cnX As ADODB.Connection = New ADODB.Connection
		Dim m_cmX As ADODB.Command = New ADODB.Command
		Dim m_strSql As New System.Text.StringBuilder("", 2 * 2048)

		Try

			Call InitCommand(m_cmX, True)

			m_cnX.CursorLocation = ADODB.CursorLocationEnum.adUseClient
			m_cnX.Open(Dsn_Fi)
			Call InitConnection(m_cnX)

			m_cmX.ActiveConnection = m_cnX

			m_strSql.Append("INSERT INTO PAYREGLEREP (BANK, RSTATUS, SEQINIT, SEQREP, VPNAME) values (")

			If p_oValues.Item("BANK") Is Nothing Then
				m_strSql.Append("null,")
			Else
				m_strSql.Append("N'")
				m_strSql.Append(p_oValues.Item("BANK").ToString.Replace("'", "''"))
				m_strSql.Append("',")
			End If

			If p_oValues.Item("RSTATUS") Is Nothing Then
				m_strSql.Append("null,")
			Else
				m_strSql.Append(CLng(p_oValues.Item("RSTATUS").ToString))
				m_strSql.Append(",")
			End If

			If p_oValues.Item("SEQINIT") Is Nothing Then
				m_strSql.Append("null,")
			Else
				m_strSql.Append(CLng(p_oValues.Item("SEQINIT").ToString))
				m_strSql.Append(",")
			End If

			If p_oValues.Item("SEQREP") Is Nothing Then
				m_strSql.Append("null,")
			Else
				m_strSql.Append(CLng(p_oValues.Item("SEQREP").ToString))
				m_strSql.Append(",")
			End If

			' The closing "')" ends both the VPNAME literal and the VALUES list. Every earlier
			' branch leaves a trailing comma so that this value can follow.
			m_strSql.Append("'")
			m_strSql.Append(Entity_Name)
			m_strSql.Append("')")

			m_cmX.CommandText = m_strSql.ToString

			m_cmX.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
			m_strSql.Remove(0, m_strSql.Length)

			m_cmX = Nothing
			m_cnX.Close()
			m_cnX = Nothing

		Catch e As Exception
			Call FreeDbContext(Nothing, m_cmX, m_cnX, 0)
			If Not WriteStackTrace Then
				WriteStackTrace = True
				Call RaiseComException("[30514]" & e.Message & "<!--" & e.StackTrace & "-->")
			Else
				Call RaiseComException("[30514]" & e.Message())
			End If

		Finally
			m_strSql = Nothing
		End Try

	End Sub
	''' <summary>
	''' Deletes the rule matching BANK, RSTATUS and the entity. Here RSTATUS is written as a quoted
	''' literal rather than in the CLng form used when reading. A non-numeric or missing value
	''' therefore reaches the database as text instead of failing in CLng.
	''' </summary>
	Public Sub ImplDelRegleRepUnit(ByRef p_oValues As RequestData)
		Dim m_strSql As New System.Text.StringBuilder("", 1024)
		Dim m_cnX As ADODB.Connection = New ADODB.Connection
		Dim m_cmX As ADODB.Command = New ADODB.Command

		Try
			Call InitCommand(m_cmX, True)

			m_cnX.CursorLocation = ADODB.CursorLocationEnum.adUseClient
			m_cnX.Open(Dsn_Fi)
			Call InitConnection(m_cnX)

			m_cmX.ActiveConnection = m_cnX

			m_strSql.Append("DELETE FROM PAYREGLEREP WHERE ")

			m_strSql.Append("PAYREGLEREP.BANK = N'")
			m_strSql.Append(Convert.ToString(p_oValues.Item("BANK")).Replace("'", "''"))
			m_strSql.Append("'")
			m_strSql.Append(" AND PAYREGLEREP.RSTATUS = N'")
			m_strSql.Append(Convert.ToString(p_oValues.Item("RSTATUS")).Replace("'", "''"))
			m_strSql.Append("'")
			m_strSql.Append(" AND PAYREGLEREP.VPNAME = '")
			m_strSql.Append(Entity_Name)
			m_strSql.Append("'")

			m_cmX.CommandText = m_strSql.ToString
			m_strSql.Remove(0, m_strSql.Length)
			' CommandText already holds the statement, so clearing the builder first does not
			' affect what runs.
			m_cmX.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

			m_cmX = Nothing
			m_cnX.Close()
			m_cnX = Nothing

		Catch e As Exception
			Call FreeDbContext(Nothing, m_cmX, m_cnX, 0)
			If Not WriteStackTrace Then
				WriteStackTrace = True
				Call RaiseComException("[30515]" & e.Message & "<!--" & e.StackTrace & "-->")
			Else
				Call RaiseComException("[30515]" & e.Message())
			End If
		Finally
			m_strSql = Nothing
		End Try

	End Sub
End Class
