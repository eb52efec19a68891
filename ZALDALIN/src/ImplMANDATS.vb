Option Strict Off
Option Explicit On


Imports ADODB
Imports System.Xml
Imports System.Xml.XPath
Imports System.Text
Imports ZALDALIN.SERVEROBRLib
Imports System.IO

''' <summary>
''' Business layer for mandates. Nearly every Impl method opens its own ADO connection from Dsn_Fi,
''' calls IsMdtAccess for PAYMDTE on Entity_Name, and builds SQL text filtered on VPNAME =
''' Entity_Name. It returns XML fragments or a Boolean that is False on completion. The navigator
''' overload of ImplImportMandate is the exception: it runs on the caller's command. The private m_
''' helpers serve the view, import and bulk-report paths. Errors go to RaiseComException with a
''' numeric code per method, and the stack trace is added while WriteStackTrace is still False.
''' </summary>
Public Class ImplMANDATS
    Inherits ZALDALIN.BASE

    '******************************************************************************
    'Class:ImplMANDATS
    '
    'Description: Implements BO mandats 
    '
    'Date : 08/12/05
    '******************************************************************************

    Private m_strImpBenefCurPayor As String = Nothing
    ''' <summary>
    ''' Rank written into the rbenef attribute of every success and reject report line. It is set
    ''' only through CurrentRank, and neither import overload resets it, so a file import reports
    ''' whatever value was last set (0 by default).
    ''' </summary>
    Private m_iImpBenefCurRank As Integer = 0
    ''' <summary>
    ''' When True, m_CtrlMandat rejects any imported mandate whose PAYEUR differs from
    ''' m_strImpBenefCurPayor. Only the two ImplImportMandate overloads assign it: the file overload
    ''' clears it and the navigator overload sets it, each at its start.
    ''' </summary>
    Private m_blnIsImpMandatFromBenef As Boolean = False

    ''' <summary>
    ''' Write-only input for the navigator import: the payor code that every imported mandate must
    ''' carry in PAYEUR. The test in m_CtrlMandat uses String.Compare with its default options, so
    ''' it is exact and case-sensitive.
    ''' </summary>
    Public WriteOnly Property CurrentPayor() As String
        Set(ByVal Value As String)
            m_strImpBenefCurPayor = Value
        End Set
    End Property

    ''' <summary>
    ''' Write-only input whose only use is the rbenef attribute of the report lines, so the caller
    ''' can tie each line back to its own item.
    ''' </summary>
    Public WriteOnly Property CurrentRank() As Integer
        Set(ByVal Value As Integer)
            m_iImpBenefCurRank = Value
        End Set
    End Property

    ''' <summary>
    ''' The payor starts as an empty string. Until CurrentPayor is set, every mandate in a navigator
    ''' import fails the payor match, because an empty PAYEUR is already rejected earlier.
    ''' </summary>
    Public Sub New()
        m_strImpBenefCurPayor = ""
    End Sub

    ''' <summary>
    ''' Builds one page of the entity's mandate list as XML. The output is a &lt;values&gt; block
    ''' echoing the selection state and a Base64 copy of the id query, then GetPagination's XML,
    ''' then &lt;lstmdt&gt; with one &lt;row&gt; per mandate. p_strWhere is appended verbatim after
    ''' the entity filter in all three queries, so it must begin with a connector such as AND. An
    ''' empty page size means 20, or, with the QNA option on, an immediate empty pagination.
    ''' </summary>
    Public Function ImplLstMandats(ByVal p_strCurrentPage As String, ByVal p_strPageSize As String, Optional ByVal p_strNbRef As String = "", Optional ByVal p_strNbRefRmv As String = "", Optional ByVal p_NbRefAll As String = "", Optional ByVal p_strWhere As String = "") As String
        '******************************************************************************
        'Procedure:ImplLstMandats
        '
        'Description: Get list of mandates
        '
        'Date : 17/11/05
        '******************************************************************************

        Dim ValOptionCrypto, ValQNAOption As Boolean
        Dim p_strXml As New StringBuilder("", 4096)
        ' Despite its name, strSQLWhere holds the COUNT(*) query given to GetPagination. It
        ' repeats the joins and filter of the page query so the counted rows match the listed
        ' rows.
        Dim strSQLWhere As New StringBuilder("", 1024)
        Dim strSQL As New StringBuilder("", 1024)
        Dim objCxn As New ADODB.Connection
        Dim objCmd As New ADODB.Command
        Dim objRs As ADODB.Recordset = Nothing
        Dim vntData As System.Array
        Dim intI As Integer
        ' Id-only query that is returned Base64-encoded in nb_ref_rq. ImplChgStatusMandat,
        ' ImplDelMandat and ImplMdfMasse decode it and paste it inside IN (...) when the user
        ' selected everything.
        Dim strSQLAccess As New StringBuilder("", 256)
        ' TransId is 0 until BeginTrans runs. Its value therefore tells FreeDbContext, in the
        ' catch block, whether a transaction had been started.
        Dim TransId As Integer = 0

        ' Result returned when the method leaves before the XML is complete.
        ImplLstMandats = ""

        Try
            '-> Init Command
            Call InitCommand(objCmd, True)

            'Open database 
            '-------------
            objCxn.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            ' Recordsets opened through objCmd inherit the client-side cursor location set just
            ' above, so results are fully fetched and GetRows can read them to the end.
            objCxn.Open(Dsn_Fi)

            'Init Connection values
            Call InitConnection(objCxn)

            '-> Init Connection for Command
            objCmd.ActiveConnection = objCxn

            ' OptionViewList fills ValOptionCrypto and ValQNAOption by reference for the PAYEFR
            ' view. Nothing else in this method sets them.
            Call OptionViewList("PAYEFR", "2", Entity_Name, objCmd, ValOptionCrypto, ValQNAOption)

            ' Read-uncommitted is chosen only with the crypto option on and database type 1. ADO
            ' applies an IsolationLevel change at the next BeginTrans, so this must stay before
            ' the BeginTrans call below.
            If ValOptionCrypto AndAlso Dsn_FiType = 1 Then
                objCxn.IsolationLevel = IsolationLevelEnum.adXactReadUncommitted
            End If

            ' QNA mode with no page size returns only pagination XML, built over a one-row query
            ' that yields 0, so the client gets an empty pager and no list. Database types other
            ' than 1 get the FROM DUAL form of that query.
            If ValQNAOption AndAlso String.IsNullOrEmpty(p_strPageSize) Then
                ' The "20" is only the page size handed to GetPagination; no mandate rows are read
                ' on this path.
                p_strXml.Append(GetPagination(p_strCurrentPage, "20", If(Dsn_FiType = 1, "SELECT 0 AS NUMELMNT", "SELECT 0 AS NUMELMNT FROM DUAL"), objCmd, ""))
                objCmd = Nothing
                objCxn.Close()
                objCxn = Nothing

                ' Command and connection are released here by hand because the normal cleanup lies
                ' past this early exit. No transaction exists yet, so none needs ending.
                ImplLstMandats = p_strXml.ToString()
                Exit Function
            ElseIf String.IsNullOrEmpty(p_strPageSize) Then
                'Do not take into account pagination
                p_strPageSize = "20"
            End If

            ' This transaction wraps reads only and is ended with RollbackTrans below. It exists
            ' to apply the isolation level chosen above.
            TransId = objCxn.BeginTrans

            ' The access check runs inside the transaction. A refusal passes the key
            ' IDS_MDTE_ACCESS_ERROR to RaiseComException.
            If Not IsMdtAccess(Entity_Name, objCmd, "PAYMDTE") Then
                Call RaiseComException("IDS_MDTE_ACCESS_ERROR")
            End If

            ' The LEFT OUTER JOINs do not remove mandates. They let the same p_strWhere text refer
            ' to ENTITE and BENEF columns in both the count and the page query.
            strSQLWhere.Append("SELECT COUNT(*) AS NUMELMNT FROM MANDAT")
            strSQLWhere.Append(" LEFT OUTER JOIN ENTITE ON MANDAT.PAYE = ENTITE.VPNAME")
            strSQLWhere.Append(" LEFT OUTER JOIN BENEF ON BENEF.BENEF_NAME = MANDAT.PAYEUR AND BENEF.VPNAME = MANDAT.VPNAME")
            strSQLWhere.Append(" WHERE MANDAT.VPNAME = '")
            strSQLWhere.Append(Entity_Name)
            strSQLWhere.Append("' ")
            strSQLWhere.Append(p_strWhere)

            ' Column order fixes the GetValue indexes used below: 0 IDMANDAT to 7 STATUS, 8
            ' BENEF_LABEL, 9 to 16 the other BENEF details, 17 MANDATCNT.CNT. Adding or moving a
            ' column means renumbering every GetValue call in the loop.
            strSQL.Append("SELECT MANDAT.IDMANDAT,MANDAT.REFERENCE,ENTITE.NOM,MANDAT.IDCREAN,MANDAT.PAYEUR,MANDAT.DATE_SIGN,MANDAT.RECURRENCE,MANDAT.STATUS,BENEF.BENEF_LABEL,")
            strSQL.Append("BENEF.BENEF_COUNTRY,BENEF.BENEF_BANK_NAME,")
            strSQL.Append("BENEF.BENEF_BANK_COUNTRY,BENEF.BENEF_BIC_CODE,")
            strSQL.Append("BENEF.BENEF_RIB_TYPE,BENEF.BENEF_TOWN,")
            strSQL.Append("BENEF.BENEF_BANK_TOWN,BENEF.BENEF_RIB,MANDATCNT.CNT")
            strSQL.Append(" FROM MANDAT ")
            strSQL.Append(" LEFT OUTER JOIN ENTITE ON MANDAT.PAYE = ENTITE.VPNAME")
            strSQL.Append(" LEFT OUTER JOIN BENEF ON BENEF.BENEF_NAME = MANDAT.PAYEUR AND BENEF.VPNAME = MANDAT.VPNAME")
            strSQL.Append(" LEFT OUTER JOIN MANDATCNT ON MANDATCNT.IDMANDAT = MANDAT.IDMANDAT ")
            strSQL.Append(" WHERE MANDAT.VPNAME = '")
            strSQL.Append(Entity_Name)
            strSQL.Append("' ")
            strSQL.Append(p_strWhere)

            ' The <values> block echoes NB_REF, NB_REF_RMV and NB_REF_ALL. The client can post
            ' them back, and the status, delete and bulk-modify methods read those same three
            ' keys.
            p_strXml.Append("<values>")
            p_strXml.Append("<nb_ref><![CDATA[")
            p_strXml.Append(p_strNbRef)
            p_strXml.Append("]]></nb_ref>")
            p_strXml.Append("<nb_ref_rmv><![CDATA[")
            p_strXml.Append(p_strNbRefRmv)
            p_strXml.Append("]]></nb_ref_rmv>")
            p_strXml.Append("<nb_ref_all><![CDATA[")
            ' Only nb_ref_all is trimmed. ImplMdfMasse also trims it, and the status and delete
            ' methods compare the posted value with "ALL" exactly.
            p_strXml.Append(p_NbRefAll.Trim())
            p_strXml.Append("]]></nb_ref_all>")
            p_strXml.Append("<nb_ref_rq><![CDATA[")

            ' This query selects only IDMANDAT, aliased NUMELMNT, with no joins or ordering. Once
            ' decoded, the text can sit directly inside an IN (...) list in the bulk statements.
            strSQLAccess.Append("SELECT IDMANDAT AS NUMELMNT FROM MANDAT WHERE VPNAME = '")
            strSQLAccess.Append(Entity_Name)
            strSQLAccess.Append("' ")
            strSQLAccess.Append(p_strWhere)

            ' Base64 keeps the quotes and comparison operators of the SQL text out of the XML.
            ' Base64ToTxt in the bulk methods reverses it.
            p_strXml.Append(TxtToBase64(strSQLAccess.ToString))
            p_strXml.Append("]]></nb_ref_rq>")
            p_strXml.Append("<EntityName><![CDATA[")
            ' Entity names are trimmed here and in ImplViewMandat, so padded stored values reach
            ' the client without trailing blanks.
            p_strXml.Append(Entity_Name.Trim)
            p_strXml.Append("]]></EntityName>")
            p_strXml.Append("<FullEntityName><![CDATA[")
            p_strXml.Append(FullEntity_Name.Trim())
            p_strXml.Append("]]></FullEntityName>")
            p_strXml.Append("</values>")

            ' GetPagination gets the count query with the requested page and size. Its XML is
            ' placed between <values> and the list.
            p_strXml.Append(GetPagination(p_strCurrentPage, p_strPageSize, strSQLWhere.ToString, objCmd, ""))

            'Get Mandats list for current page
            objCmd.CommandText = LimiteRow(strSQL.ToString, p_strPageSize, p_strCurrentPage, "MANDAT.IDMANDAT DESC", Dsn_FiType)
            ' LimiteRow, called just above with page size, page number, the sort MANDAT.IDMANDAT
            ' DESC and the database type, produced the command text. The builder is cleared once
            ' the text has been copied.
            strSQL.Remove(0, strSQL.Length)

            objRs = objCmd.Execute

            ' An empty page writes no <lstmdt> element at all, so callers must treat its absence
            ' as an empty list.
            If Not objRs.EOF Then

                'Extract data from rs
                vntData = objRs.GetRows

                ' GetRows has copied every fetched row into vntData (first index the field, second
                ' the row), so the recordset can be closed before the XML is built.
                objRs.Close()
                objRs = Nothing

                ' The v attribute tells the client whether the current user has
                ' Validating_Privilege: 1 if so, 0 otherwise.
                If Validating_Privilege Then
                    p_strXml.Append("<lstmdt v=" & Chr(34) & "1" & Chr(34) & ">")
                Else
                    p_strXml.Append("<lstmdt v=" & Chr(34) & "0" & Chr(34) & ">")
                End If

                ' GetLength(1) is the number of fetched rows; the first index picks the column in
                ' SELECT order.
                For intI = 0 To vntData.GetLength(1) - 1
                    p_strXml.Append("<row>")
                    p_strXml.Append("<id>")
                    p_strXml.Append(vntData.GetValue(0, intI).ToString())
                    p_strXml.Append("</id>")
                    p_strXml.Append("<ref><![CDATA[")
                    p_strXml.Append(vntData.GetValue(1, intI).ToString())
                    p_strXml.Append("]]></ref>")
                    p_strXml.Append("<paye><![CDATA[")
                    p_strXml.Append(vntData.GetValue(2, intI).ToString())
                    p_strXml.Append("]]></paye>")
                    p_strXml.Append("<idcrean><![CDATA[")
                    p_strXml.Append(vntData.GetValue(3, intI).ToString())
                    p_strXml.Append("]]></idcrean>")
                    p_strXml.Append("<payeur><![CDATA[")
                    p_strXml.Append(vntData.GetValue(4, intI).ToString())
                    p_strXml.Append("]]></payeur>")
                    p_strXml.Append("<datesign>")

                    ' A null signing date leaves <datesign> empty. Otherwise the date is
                    ' month-first when the thread locale is 1033 and day-first for any other
                    ' locale, the same split that ImplCreateMandat and ImplModMandat use when
                    ' parsing dates back.
                    If vntData.GetValue(5, intI) IsNot System.DBNull.Value Then
                        If GetThreadLocale() = 1033 Then
                            p_strXml.Append(CDate(vntData.GetValue(5, intI)).ToString("MM/dd/yyyy"))
                        Else
                            p_strXml.Append(CDate(vntData.GetValue(5, intI)).ToString("dd/MM/yyyy"))
                        End If
                    End If

                    p_strXml.Append("</datesign>")
                    p_strXml.Append("<reccur>")
                    p_strXml.Append(vntData.GetValue(6, intI).ToString())
                    p_strXml.Append("</reccur>")
                    p_strXml.Append("<status>")
                    p_strXml.Append(vntData.GetValue(7, intI).ToString())
                    p_strXml.Append("</status>")
                    p_strXml.Append("<benef_label><![CDATA[")
                    ' Columns from the outer joins can be null. DBNull.ToString returns an empty
                    ' string, so such values become empty CDATA sections instead of errors.
                    p_strXml.Append(vntData.GetValue(8, intI).ToString())
                    p_strXml.Append("]]></benef_label>")
                    p_strXml.Append("<FormatToolTipPay>")
                    p_strXml.Append("<benef_country><![CDATA[")
                    p_strXml.Append(vntData.GetValue(9, intI).ToString())
                    p_strXml.Append("]]></benef_country>")
                    p_strXml.Append("<benef_bank_name><![CDATA[")
                    p_strXml.Append(vntData.GetValue(10, intI).ToString())
                    p_strXml.Append("]]></benef_bank_name>")
                    p_strXml.Append("<benef_bank_country><![CDATA[")
                    p_strXml.Append(vntData.GetValue(11, intI).ToString())
                    p_strXml.Append("]]></benef_bank_country>")
                    p_strXml.Append("<benef_bic_code><![CDATA[")
                    p_strXml.Append(vntData.GetValue(12, intI).ToString())
                    p_strXml.Append("]]></benef_bic_code>")
                    p_strXml.Append("<benef_rib_type>")
                    p_strXml.Append(vntData.GetValue(13, intI).ToString())
                    p_strXml.Append("</benef_rib_type>")
                    p_strXml.Append("<benef_town><![CDATA[")
                    p_strXml.Append(vntData.GetValue(14, intI).ToString())
                    p_strXml.Append("]]></benef_town>")
                    p_strXml.Append("<benef_bank_town><![CDATA[")
                    p_strXml.Append(vntData.GetValue(15, intI).ToString())
                    p_strXml.Append("]]></benef_bank_town>")
                    p_strXml.Append("<benef_rib><![CDATA[")
                    p_strXml.Append(vntData.GetValue(16, intI).ToString())
                    p_strXml.Append("]]></benef_rib>")
                    p_strXml.Append("</FormatToolTipPay>")

                    p_strXml.Append("<cnt>")
                    ' CNT comes from MANDATCNT through a left join, so mandates without a
                    ' MANDATCNT row get an empty <cnt>.
                    p_strXml.Append(vntData.GetValue(17, intI).ToString())
                    p_strXml.Append("</cnt>")
                    p_strXml.Append("</row>")
                Next

                p_strXml.Append("</lstmdt>")

            Else
                objRs = Nothing
            End If

            objCmd = Nothing
            ' Ends the read-only transaction. No statement changed data, so rolling back leaves
            ' the database as it was.
            objCxn.RollbackTrans()
            objCxn.Close()
            objCxn = Nothing

            ImplLstMandats = p_strXml.ToString

        Catch e As Exception
            ' FreeDbContext receives the recordset, command, connection and TransId that exist at
            ' the moment of failure.
            Call FreeDbContext(objRs, objCmd, objCxn, TransId)

            ' While WriteStackTrace is False, the message carries the stack trace inside an XML
            ' comment after the [15000] code. The flag is set first, so later errors carry only
            ' the code and message.
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[15000]" & e.Message & "<!--" & e.StackTrace & "-->")
            Else
                RaiseComException("[15000]" & e.Message)
            End If

        Finally
            strSQLWhere = Nothing
            strSQL = Nothing
            strSQLAccess = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Echoes every key of p_oValues as an element named after the key, with the trimmed value in
    ''' CDATA. Keys are used as tag names unchanged, so they must be valid XML names. Element order
    ''' follows the enumeration of p_oValues.Keys.
    ''' </summary>
    Private Sub m_ViewAddMandat(ByRef p_strXml As StringBuilder, ByRef p_oValues As REQUESTDATA)
        '******************************************************************************
        'Procedure:m_ViewAddMandant
        '
        'Description: Create xml structure for mandat creation
        '
        'Date : 20/06/05
        '******************************************************************************
        Dim enumKeys As IEnumerator

        Try
            'Get Keys list
            'In m_oHashValues,Keys contains all tags name
            'Same data with same sequence
            enumKeys = p_oValues.Keys.GetEnumerator()

            'Create xml file
            While enumKeys.MoveNext()
                p_strXml.Append("<")
                p_strXml.Append(enumKeys.Current.ToString())
                p_strXml.Append("><![CDATA[")

                ' A key whose value is Nothing still gets its opening and closing tags, so the
                ' form receives every field even when it is empty.
                If p_oValues.Item(enumKeys.Current.ToString()) IsNot Nothing Then
                    p_strXml.Append(p_oValues.Item(enumKeys.Current.ToString()).ToString().Trim())
                End If

                p_strXml.Append("]]></")
                p_strXml.Append(enumKeys.Current.ToString())
                p_strXml.Append(">")
            End While

        Catch e As Exception
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[15002]" & e.Message & "<!--" & e.StackTrace & "-->")
            Else
                RaiseComException("[15002]" & e.Message)
            End If
        Finally
            enumKeys = Nothing
        End Try
    End Sub


    ''' <summary>
    ''' Request-based edit view used for MOD+: the same echo as m_ViewAddMandat, preceded by
    ''' &lt;mdtid&gt;. ImplViewMandat has already passed the id through CLng, so that element holds
    ''' digits only.
    ''' </summary>
    Private Sub m_ViewModMandat(ByRef p_strXml As System.Text.StringBuilder, ByVal p_strIdMandat As String, ByRef p_oValues As REQUESTDATA)
        '******************************************************************************
        'Procedure:m_ViewModMandat
        '
        'Description: Create xml structure for mandat modification (MOD+)
        '
        'Date : 20/06/05
        '******************************************************************************
        Dim enumKeys As IEnumerator

        Try
            'Create xml file
            p_strXml.Append("<mdtid>")
            p_strXml.Append(p_strIdMandat)
            p_strXml.Append("</mdtid>")

            'Get Keys list
            'In m_oHashValues,Keys contains all tags name
            'Same data with same sequence
            enumKeys = p_oValues.Keys.GetEnumerator()

            ' Same loop as in m_ViewAddMandat. Values are trimmed, but nothing inside them is
            ' escaped beyond the CDATA wrapper.
            While enumKeys.MoveNext()
                p_strXml.Append("<")
                p_strXml.Append(enumKeys.Current.ToString())
                p_strXml.Append("><![CDATA[")

                If p_oValues.Item(enumKeys.Current.ToString()) IsNot Nothing Then
                    p_strXml.Append(p_oValues.Item(enumKeys.Current.ToString()).ToString().Trim())
                End If

                p_strXml.Append("]]></")
                p_strXml.Append(enumKeys.Current.ToString())
                p_strXml.Append(">")
            End While

        Catch e As Exception
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[15008]" & e.Message & "<!--" & e.StackTrace & "-->")
            Else
                RaiseComException("[15008]" & e.Message)
            End If
        Finally
            enumKeys = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Database-based edit view used for MOD. It reads one mandate of the entity by id and writes
    ''' its stored fields, splitting IDCREAN into COUNTRY, KEY, CODE and ID at fixed offsets. When
    ''' no row matches, nothing is appended, and the caller still adds &lt;cmd&gt;MOD+&lt;/cmd&gt;.
    ''' </summary>
    Private Sub m_ViewModMandat(ByRef p_strXml As System.Text.StringBuilder, ByVal p_strIdMandat As String, ByRef p_oCmd As ADODB.Command)
        '******************************************************************************
        'Procedure:m_ViewModMandant
        '
        'Description: Create xml structure for mandat modification (MOD)
        '
        'Date : 20/06/05
        '******************************************************************************
        Dim strSQL As New StringBuilder("", 1024)
        Dim objRs As ADODB.Recordset = Nothing

        Dim vntData As System.Array

        Try
            ' Column order sets the indexes: 0 IDMANDAT, 1 REFERENCE, 2 PAYE, 3 ENTITE.NOM, 4
            ' IDCREAN, 5 PAYEUR, 6 DATE_SIGN, 7 RECURRENCE, 8 BENEF_LABEL, 9 STATUS, 10
            ' DATE_MIGR_FLAG, 11 DATE_MIGR, 12 CNT_DESC, 13 REFBEFMIGR. BENEF_LABEL precedes
            ' STATUS here, unlike in the list query.
            strSQL.Append("SELECT MANDAT.IDMANDAT,MANDAT.REFERENCE,MANDAT.PAYE,ENTITE.NOM,MANDAT.IDCREAN,MANDAT.PAYEUR,MANDAT.DATE_SIGN,MANDAT.RECURRENCE,BENEF.BENEF_LABEL,MANDAT.STATUS,MANDAT.DATE_MIGR_FLAG,MANDAT.DATE_MIGR,MANDAT.CNT_DESC,MANDAT.REFBEFMIGR")
            strSQL.Append(" FROM MANDAT")
            strSQL.Append(" LEFT OUTER JOIN ENTITE ON MANDAT.PAYE = ENTITE.VPNAME")
            strSQL.Append(" LEFT OUTER JOIN BENEF ON BENEF.BENEF_NAME = MANDAT.PAYEUR AND BENEF.VPNAME = MANDAT.VPNAME")
            strSQL.Append(" WHERE MANDAT.VPNAME = '")
            strSQL.Append(Entity_Name)
            strSQL.Append("' AND MANDAT.IDMANDAT = ")
            ' CLng validates the id and writes it as a bare number. A non-numeric id throws and is
            ' reported under 15003.
            strSQL.Append(CLng(p_strIdMandat))
            p_oCmd.CommandText = strSQL.ToString()
            strSQL.Remove(0, strSQL.Length)
            ' Runs on the command and connection of ImplViewMandat; this helper neither opens nor
            ' closes them.
            objRs = p_oCmd.Execute()


            ' At most one row is expected, since the id and the entity are both fixed. Only row 0
            ' is read.
            If Not objRs.EOF Then

                'Extract data from rs
                vntData = objRs.GetRows

                objRs.Close()
                objRs = Nothing

                'Create xml file
                p_strXml.Append("<mdtid>")
                p_strXml.Append(vntData.GetValue(0, 0).ToString())
                p_strXml.Append("</mdtid>")
                p_strXml.Append("<REF><![CDATA[")
                p_strXml.Append(vntData.GetValue(1, 0).ToString().Trim())
                p_strXml.Append("]]></REF>")
                p_strXml.Append("<PAYE><![CDATA[")
                p_strXml.Append(vntData.GetValue(2, 0).ToString().Trim())
                p_strXml.Append("]]></PAYE>")
                p_strXml.Append("<PAYE_LABEL><![CDATA[")
                p_strXml.Append(vntData.GetValue(3, 0).ToString().Trim())
                p_strXml.Append("]]></PAYE_LABEL>")
                p_strXml.Append("<COUNTRY><![CDATA[")
                ' IDCREAN is split at the offsets ImplCreateMandat assembles it with: 2 characters
                ' of country, 2 of key, 3 of code, then 28 from offset 7. Substring(7, 28) needs a
                ' stored value of at least 35 characters, or it throws and the view fails with
                ' 15003. Example: "BE7 XY " followed by 28 characters gives COUNTRY BE, KEY "7 ",
                ' CODE "XY " and ID the trimmed rest.
                p_strXml.Append(vntData.GetValue(4, 0).ToString().Substring(0, 2))
                p_strXml.Append("]]></COUNTRY>")
                p_strXml.Append("<KEY><![CDATA[")
                p_strXml.Append(vntData.GetValue(4, 0).ToString().Substring(2, 2))
                p_strXml.Append("]]></KEY>")
                p_strXml.Append("<CODE><![CDATA[")
                p_strXml.Append(vntData.GetValue(4, 0).ToString().Substring(4, 3))
                p_strXml.Append("]]></CODE>")
                p_strXml.Append("<ID><![CDATA[")
                p_strXml.Append(vntData.GetValue(4, 0).ToString().Substring(7, 28).Trim())
                p_strXml.Append("]]></ID>")
                p_strXml.Append("<PAYEUR><![CDATA[")
                p_strXml.Append(vntData.GetValue(5, 0).ToString().Trim())
                p_strXml.Append("]]></PAYEUR>")
                ' PAYEUR_LABEL is the payor code, " - ", and the BENEF label. Without a matching
                ' BENEF row the text ends in " - ".
                p_strXml.Append("<PAYEUR_LABEL><![CDATA[")
                p_strXml.Append(vntData.GetValue(5, 0).ToString().Trim())
                p_strXml.Append(" - ")
                p_strXml.Append(vntData.GetValue(8, 0).ToString())
                p_strXml.Append("]]></PAYEUR_LABEL>")
                p_strXml.Append("<DATESIGN><![CDATA[")

                ' The date passes through ToString and CDate, so it is re-parsed with the current
                ' culture, then written month-first for locale 1033 and day-first otherwise. A
                ' null date leaves the CDATA empty.
                If vntData.GetValue(6, 0) IsNot System.DBNull.Value Then
                    If GetThreadLocale() = 1033 Then
                        p_strXml.Append(CDate(vntData.GetValue(6, 0).ToString()).ToString("MM/dd/yyyy"))
                    Else
                        p_strXml.Append(CDate(vntData.GetValue(6, 0).ToString()).ToString("dd/MM/yyyy"))
                    End If
                End If

                p_strXml.Append("]]></DATESIGN>")
                p_strXml.Append("<TYPERECUR><![CDATA[")
                p_strXml.Append(vntData.GetValue(7, 0).ToString())
                p_strXml.Append("]]></TYPERECUR>")
                ' S carries the numeric STATUS and DATEMIGROPT carries DATE_MIGR_FLAG. Both are
                ' plain text without CDATA and come back as the form's DATEMIGROPT value.
                p_strXml.Append("<S>")
                p_strXml.Append(vntData.GetValue(9, 0).ToString())
                p_strXml.Append("</S>")
                p_strXml.Append("<DATEMIGROPT>")
                p_strXml.Append(vntData.GetValue(10, 0).ToString())
                p_strXml.Append("</DATEMIGROPT>")
                p_strXml.Append("<DATEMIGR><![CDATA[")

                ' The migration date follows the same null and locale rules as the signing date.
                If vntData.GetValue(11, 0) IsNot System.DBNull.Value Then
                    If GetThreadLocale() = 1033 Then
                        p_strXml.Append(CDate(vntData.GetValue(11, 0).ToString()).ToString("MM/dd/yyyy"))
                    Else
                        p_strXml.Append(CDate(vntData.GetValue(11, 0).ToString()).ToString("dd/MM/yyyy"))
                    End If
                End If

                p_strXml.Append("]]></DATEMIGR>")
                p_strXml.Append("<CNTDESC><![CDATA[")
                p_strXml.Append(vntData.GetValue(12, 0).ToString().Trim())
                p_strXml.Append("]]></CNTDESC>")
                p_strXml.Append("<REFOLD><![CDATA[")
                p_strXml.Append(vntData.GetValue(13, 0).ToString())
                p_strXml.Append("]]></REFOLD>")
            Else
                objRs.Close()
                objRs = Nothing
            End If

        Catch e As Exception
            ' Only the recordset is released here; the command and connection belong to
            ' ImplViewMandat.
            Call FreeDbContext(objRs, Nothing, Nothing, 0)

            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[15003]" & e.Message & "<!--" & e.StackTrace & "-->")
            Else
                RaiseComException("[15003]" & e.Message)
            End If
        Finally
            strSQL = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Builds the XML for the create or edit form. Every call writes the entity names, the optional
    ''' paging echo, the payee country and the ICS control flag. Edits also get MODIFINI. A body is
    ''' then added by one of three helpers chosen by p_strCmd. p_oValues is changed in place when
    ''' PAYE is missing. Any command other than ADD, MOD or MOD+ gets the common part only, with no
    ''' &lt;cmd&gt;.
    ''' </summary>
    Public Function ImplViewMandat(ByVal p_strCmd As String, ByVal p_strIdMandat As String, ByRef p_oValues As REQUESTDATA) As String
        '******************************************************************************
        'Procedure:ImplViewMandant
        '
        'Description: Create xml structure for mandat creation or modification 
        '
        'Date : 20/06/05
        '******************************************************************************

        Dim p_strXml As New StringBuilder("", 4096)
        Dim strSQL As New StringBuilder("", 512)
        Dim objCxn As New ADODB.Connection
        Dim objCmd As New ADODB.Command
        Dim objRs As ADODB.Recordset = Nothing

        ImplViewMandat = ""

        Try
            '-> Init Command
            Call InitCommand(objCmd, True)

            'Open database 
            '-------------
            objCxn.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            ' No transaction is opened in this method, which is why every FreeDbContext call here
            ' receives 0.
            objCxn.Open(Dsn_Fi)

            'Init Connection values
            Call InitConnection(objCxn)

            '-> Init Connection for Command
            objCmd.ActiveConnection = objCxn

            ' Access is checked before any mandate data is read.
            If Not IsMdtAccess(Entity_Name, objCmd, "PAYMDTE") Then
                Call RaiseComException("IDS_MDTE_ACCESS_ERROR")
            End If

            p_strXml.Append("<EntityName><![CDATA[")
            p_strXml.Append(Entity_Name.Trim)
            p_strXml.Append("]]></EntityName>")
            p_strXml.Append("<FullEntityName><![CDATA[")
            p_strXml.Append(FullEntity_Name.Trim)
            p_strXml.Append("]]></FullEntityName>")

            ' A missing or empty PAYE defaults to the entity itself, with its full name as the
            ' label. The defaults are written into p_oValues, so the ADD echo and the country
            ' query below both see them.
            If p_oValues.Item("PAYE") Is Nothing OrElse String.IsNullOrEmpty(p_oValues.Item("PAYE").ToString()) Then
                p_oValues.Item("PAYE") = Entity_Name.Trim
                p_oValues.Item("PAYE_LABEL") = FullEntity_Name.Trim
            End If

            If p_oValues.Item("PG_CUR") IsNot Nothing Then
                p_strXml.Append("<pgcur>")
                ' pgcur and pgnb are written without CDATA, so SecurityElement.Escape replaces the
                ' XML special characters in them.
                p_strXml.Append(System.Security.SecurityElement.Escape(p_oValues.Item("PG_CUR").ToString()))
                p_strXml.Append("</pgcur>")
            End If

            If p_oValues.Item("PG_NB") IsNot Nothing Then
                p_strXml.Append("<pgnb>")
                p_strXml.Append(System.Security.SecurityElement.Escape(p_oValues.Item("PG_NB").ToString()))
                p_strXml.Append("</pgnb>")
            End If

            ' Looks up the payee's country in SIGN_ENT, with apostrophes doubled so the PAYE text
            ' stays inside its literal.
            objCmd.CommandText = "SELECT CODEPAYS FROM SIGN_ENT WHERE VPNAME = '" & p_oValues.Item("PAYE").ToString().Replace("'", "''") & "'"
            objRs = objCmd.Execute()
            If Not objRs.EOF Then
                p_strXml.Append("<CountryPaye>")
                p_strXml.Append(objRs.Fields("CODEPAYS").Value.ToString().Trim)
                p_strXml.Append("</CountryPaye>")
            Else
                p_strXml.Append("<CountryPaye/>")
            End If
            objRs.Close()
            objRs = Nothing

            'Check If ICS Key is On or off (Default:On)
            objCmd.CommandText = "SELECT STATUS FROM CTRLKEY WHERE VPNAME = '" & Entity_Name & "' AND IDKEY = 6"
            ' The entity's CTRLKEY row with IDKEY 6 gives <ctrlics> its STATUS. ImplImportMandate
            ' reads the same row and runs the ICS key test only when STATUS is 1.
            objRs = objCmd.Execute()

            If Not objRs.EOF Then
                p_strXml.Append("<ctrlics>")
                p_strXml.Append(objRs.Fields("STATUS").Value.ToString())
                p_strXml.Append("</ctrlics>")
            Else
                ' Without a row the element holds 0.
                p_strXml.Append("<ctrlics>0</ctrlics>")
            End If
            objRs.Close()
            objRs = Nothing

            'Check If modification of the mandate is allowed
            If String.Compare(p_strCmd, "ADD") <> 0 Then

                ' Edits normalise the id with CLng, so non-numeric ids stop here with 15001 and
                ' the value later placed in SQL and in <mdtid> holds digits only.
                p_strIdMandat = CLng(p_strIdMandat).ToString()
                'We can not select into VIR table an indexed field with Text/Note type like IdMandat
                'THEN no indexing is done
                'WORK AROUND : Add "*" to WHERE's clause
                If Dsn_FiType = 1 Then
                    ' Looks for any type-6 VIR row of this mandate whose STATUS is not in
                    ' (3,5,7,13,18). One row is enough, hence TOP 1 for database type 1 and ROWNUM
                    ' = 1 for the others.
                    strSQL.Append("SELECT TOP 1 IDTRSVIR FROM VIR WHERE VIR.VIR_TYPE = 6 AND VIR.STATUS NOT IN (3,5,7,13,18) AND VIR.IDMANDAT = ")
                    strSQL.Append(p_strIdMandat)
                    strSQL.Append(" AND VIR.VPNAME = '")
                    strSQL.Append(Entity_Name)
                    strSQL.Append("'")
                Else
                    strSQL.Append("SELECT IDTRSVIR FROM VIR WHERE VIR.VIR_TYPE = 6 AND VIR.STATUS NOT IN (3,5,7,13,18) AND VIR.IDMANDAT = ")
                    strSQL.Append(p_strIdMandat)
                    strSQL.Append(" AND VIR.VPNAME = '")
                    strSQL.Append(Entity_Name)
                    strSQL.Append("' AND ROWNUM = 1")
                End If


                objCmd.CommandText = strSQL.ToString()
                objRs = objCmd.Execute()

                ' MODIFINI is 1 when such a row exists and 2 when none does. ImplModMandat re-runs
                ' the same query, refuses a request whose MODIFINI no longer matches, and uses the
                ' value to decide which columns may change.
                If Not objRs.EOF Then
                    p_strXml.Append("<MODIFINI>1</MODIFINI>")
                Else
                    p_strXml.Append("<MODIFINI>2</MODIFINI>")
                End If

                objRs.Close()
                objRs = Nothing

            End If

            ' Dispatch uses an exact, case-sensitive compare. ADD echoes the request; MOD loads
            ' the stored mandate; MOD+ echoes the request with the id. MOD and MOD+ both name MOD+
            ' as the next command.
            If String.Compare(p_strCmd, "ADD") = 0 Then
                Call m_ViewAddMandat(p_strXml, p_oValues)
                p_strXml.Append("<cmd>ADD</cmd>")
            ElseIf String.Compare(p_strCmd, "MOD") = 0 Then
                Call m_ViewModMandat(p_strXml, p_strIdMandat, objCmd)
                p_strXml.Append("<cmd>MOD+</cmd>")
            ElseIf String.Compare(p_strCmd, "MOD+") = 0 Then
                ' view for start modification
                Call m_ViewModMandat(p_strXml, p_strIdMandat, p_oValues)
                p_strXml.Append("<cmd>MOD+</cmd>")
            End If

            ' Normal cleanup. On the error path, FreeDbContext receives the same three objects
            ' instead.
            objCmd = Nothing

            objCxn.Close()
            objCxn = Nothing

            ImplViewMandat = p_strXml.ToString()

        Catch e As Exception
            Call FreeDbContext(objRs, objCmd, objCxn, 0)

            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[15001]" & e.Message & "<!--" & e.StackTrace & "-->")
            Else
                RaiseComException("[15001]" & e.Message)
            End If
        Finally
            strSQL = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Inserts one MANDAT row from form values in its own transaction. Missing REF, PAYE and PAYEUR
    ''' become a single space, and missing dates and CNTDESC become NULL. IDCREAN is rebuilt from
    ''' four parts, and STATUS follows INCOMP and Validating_Privilege. TYPERECUR is required:
    ''' without it, ToString fails and the insert is abandoned under 15004.
    ''' </summary>
    Public Sub ImplCreateMandat(ByRef p_oValues As REQUESTDATA)
        '******************************************************************************
        'Procedure:ImplCreateMandant
        '
        'Description: Mandat creation
        '
        'Date : 21/06/05
        '******************************************************************************

        Dim p_objCxn As New ADODB.Connection
        Dim p_objCmd As New ADODB.Command
        Dim p_strSQL As New StringBuilder("", 4096)
        Dim strIDCrean As String
        Dim strValue As String
        Dim TransId As Integer = 0
        Dim arrSplitDate() As String

        Try
            '-> Init Command
            Call InitCommand(p_objCmd, True)

            'Open database for creation
            '---------------------------------
            p_objCxn.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            ' The connection is opened before InitConnection, as in every method here, so that
            ' call works on an open connection.
            p_objCxn.Open(Dsn_Fi)

            '-> Init Connection values
            Call InitConnection(p_objCxn)

            ' The transaction starts before the access check, so TransId is already set if the
            ' check refuses.
            TransId = p_objCxn.BeginTrans()

            '-> Init Command
            p_objCmd.ActiveConnection = p_objCxn

            If Not IsMdtAccess(Entity_Name, p_objCmd, "PAYMDTE") Then
                Call RaiseComException("IDS_MDTE_ACCESS_ERROR")
            End If

            ' The VALUES list must follow this column order exactly. Each text value is an N'...'
            ' literal with apostrophes doubled, and the ",N'" appended after each value opens the
            ' next literal.
            p_strSQL.Append("INSERT INTO MANDAT (REFERENCE,PAYE,IDCREAN,PAYEUR,DATE_SIGN,DATE_MIGR_FLAG,DATE_MIGR,CNT_DESC,RECURRENCE,STATUS,DATE_TIME_CREA,VUNAME_CREA,FULLVUNAME_CREA,VUNAME_LAST_ACTION,FULLVUNAME_LAST_ACTION,VPNAME) values (N'")
            ' A missing REF is written as a single space instead of an empty string. PAYE and
            ' PAYEUR follow the same rule.
            If p_oValues.Item("REF") Is Nothing Then
                p_strSQL.Append(" ',N'")
            Else
                p_strSQL.Append(p_oValues.Item("REF").ToString.Replace("'", "''"))
                p_strSQL.Append("',N'")
            End If

            If p_oValues.Item("PAYE") Is Nothing Then
                p_strSQL.Append(" ',N'")
            Else
                p_strSQL.Append(p_oValues.Item("PAYE").ToString.Replace("'", "''"))
                p_strSQL.Append("',N'")
            End If

            'Compute IDCrean field
            If p_oValues.Item("COUNTRY") Is Nothing Then
                ' IDCREAN is COUNTRY as given (two spaces when missing), KEY padded to 2, CODE
                ' padded to 3, and ID as given. These are the offsets m_ViewModMandat reads back.
                ' Example: COUNTRY "BE", KEY "7", CODE "XY", ID "123" give "BE7 XY 123".
                strValue = ""
                strIDCrean = strValue.PadRight(2, CType(" ", Char))
            Else
                strIDCrean = p_oValues.Item("COUNTRY").ToString()
            End If

            If p_oValues.Item("KEY") Is Nothing Then
                strValue = ""
                strIDCrean = strIDCrean & strValue.PadRight(2, CType(" ", Char))
            Else
                ' PadRight only lengthens: a KEY longer than 2 is kept whole and shifts CODE and
                ' ID to the right.
                strIDCrean = strIDCrean & p_oValues.Item("KEY").ToString.PadRight(2, CType(" ", Char))
            End If

            If p_oValues.Item("CODE") Is Nothing Then
                strValue = ""
                strIDCrean = strIDCrean & strValue.PadRight(3, CType(" ", Char))
            Else
                strIDCrean = strIDCrean & p_oValues.Item("CODE").ToString.PadRight(3, CType(" ", Char))
            End If

            If p_oValues.Item("ID") IsNot Nothing Then
                strIDCrean = strIDCrean & p_oValues.Item("ID").ToString
            End If

            ' Apostrophes are doubled once on the assembled value, which covers every part.
            p_strSQL.Append(strIDCrean.Replace("'", "''"))

            p_strSQL.Append("',N'")
            If p_oValues.Item("PAYEUR") Is Nothing Then
                p_strSQL.Append(" ',")
            Else
                p_strSQL.Append(p_oValues.Item("PAYEUR").ToString.Replace("'", "''"))
                p_strSQL.Append("',")
            End If

            ' Dates arrive as text split on '/', are normalised by m_NormDateParts, and are
            ' written as an ODBC {ts 'yyyy-mm-dd 00:00:00'} literal. For locale 1033 the first
            ' part is the month, otherwise the second. Example in a day-first locale: parts "5",
            ' "09" and a year become year-09-05, since "09" is first turned into "9" and then
            ' padded again.
            If p_oValues.Item("DATESIGN") Is Nothing Then
                p_strSQL.Append("NULL,")
            Else
                'YYYY-MM-DD
                p_strSQL.Append("{ts '")
                ' Text without two '/' separators gives fewer than three parts, and
                ' m_NormDateParts then fails on the missing index.
                arrSplitDate = p_oValues.Item("DATESIGN").ToString.Split("/"c)
                Call m_NormDateParts(arrSplitDate)
                p_strSQL.Append(arrSplitDate(2))
                p_strSQL.Append("-")
                If GetThreadLocale() = 1033 Then ' MM/dd/yyyy
                    If arrSplitDate(0).Length = 1 Then
                        p_strSQL.Append("0")
                    End If
                    p_strSQL.Append(arrSplitDate(0))
                    p_strSQL.Append("-")
                    If arrSplitDate(1).Length = 1 Then
                        p_strSQL.Append("0")
                    End If
                    p_strSQL.Append(arrSplitDate(1))
                Else ' dd/MM/yyyy
                    If arrSplitDate(1).Length = 1 Then
                        p_strSQL.Append("0")
                    End If
                    p_strSQL.Append(arrSplitDate(1))
                    p_strSQL.Append("-")
                    If arrSplitDate(0).Length = 1 Then
                        p_strSQL.Append("0")
                    End If
                    p_strSQL.Append(arrSplitDate(0))
                End If
                p_strSQL.Append(" 00:00:00'}")
                p_strSQL.Append(",")
            End If

            If p_oValues.Item("DATEMIGROPT") Is Nothing Then
                p_strSQL.Append("NULL")
            Else
                ' CInt keeps the flag numeric in the SQL. A non-numeric DATEMIGROPT throws and
                ' cancels the insert.
                p_strSQL.Append(CInt(p_oValues.Item("DATEMIGROPT").ToString()))
            End If
            p_strSQL.Append(",")

            ' DATE_MIGR is written only when DATEMIGR is non-empty and DATEMIGROPT is present and
            ' not "0". Every other combination stores NULL, so no migration date is kept next to a
            ' zero or missing flag.
            If p_oValues.Item("DATEMIGR") Is Nothing OrElse String.IsNullOrEmpty(p_oValues.Item("DATEMIGR").ToString()) OrElse p_oValues.Item("DATEMIGROPT") Is Nothing Then
                p_strSQL.Append("NULL")
            Else
                If String.Compare(p_oValues.Item("DATEMIGROPT").ToString(), "0") = 0 Then
                    p_strSQL.Append("NULL")
                Else
                    'YYYY-MM-DD
                    p_strSQL.Append("{ts '")
                    arrSplitDate = p_oValues.Item("DATEMIGR").ToString.Split("/"c)
                    Call m_NormDateParts(arrSplitDate)
                    p_strSQL.Append(arrSplitDate(2))
                    p_strSQL.Append("-")
                    If GetThreadLocale() = 1033 Then ' MM/dd/yyyy
                        If arrSplitDate(0).Length = 1 Then
                            p_strSQL.Append("0")
                        End If
                        p_strSQL.Append(arrSplitDate(0))
                        p_strSQL.Append("-")
                        If arrSplitDate(1).Length = 1 Then
                            p_strSQL.Append("0")
                        End If
                        p_strSQL.Append(arrSplitDate(1))
                    Else ' dd/MM/yyyy
                        If arrSplitDate(1).Length = 1 Then
                            p_strSQL.Append("0")
                        End If
                        p_strSQL.Append(arrSplitDate(1))
                        p_strSQL.Append("-")
                        If arrSplitDate(0).Length = 1 Then
                            p_strSQL.Append("0")
                        End If
                        p_strSQL.Append(arrSplitDate(0))
                    End If
                    p_strSQL.Append(" 00:00:00'}")
                End If
            End If

            p_strSQL.Append(",")
            ' A missing CNTDESC is stored as NULL; a present one is kept with apostrophes doubled.
            If p_oValues.Item("CNTDESC") Is Nothing Then
                p_strSQL.Append("NULL")
            Else
                p_strSQL.Append("'")
                p_strSQL.Append(p_oValues.Item("CNTDESC").ToString().Replace("'", "''"))
                p_strSQL.Append("'")
            End If

            p_strSQL.Append(",")
            ' RECURRENCE takes TYPERECUR as an integer, so the value is not range-checked here.
            p_strSQL.Append(CInt(p_oValues.Item("TYPERECUR").ToString))
            p_strSQL.Append(",")

            ' STATUS is 3 when INCOMP equals "OK". Otherwise, including when INCOMP is missing,
            ' the creator's Validating_Privilege picks 1 or 0.
            If p_oValues.Item("INCOMP") Is Nothing Then
                If Validating_Privilege Then
                    p_strSQL.Append("1")
                Else
                    p_strSQL.Append("0")
                End If
            Else
                If (String.Compare(p_oValues.Item("INCOMP").ToString, "OK") = 0) Then
                    p_strSQL.Append("3")
                Else
                    If Validating_Privilege Then
                        p_strSQL.Append("1")
                    Else
                        p_strSQL.Append("0")
                    End If
                End If
            End If

            ' {fn now()} is the ODBC scalar function, so the timestamp is evaluated with the
            ' statement. The creator and last-action columns both receive the current user.
            p_strSQL.Append(",{fn now()},'")
            p_strSQL.Append(User_Name)
            p_strSQL.Append("',N'")
            p_strSQL.Append(FullUser_Name.Replace("'", "''"))
            p_strSQL.Append("','")
            p_strSQL.Append(User_Name)
            p_strSQL.Append("',N'")
            p_strSQL.Append(FullUser_Name.Replace("'", "''"))
            p_strSQL.Append("','")
            p_strSQL.Append(Entity_Name)
            p_strSQL.Append("')")

            p_objCmd.CommandText = p_strSQL.ToString
            ' adExecuteNoRecords tells ADO not to build a recordset for the INSERT.
            p_objCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
            p_strSQL.Remove(0, p_strSQL.Length)
            ' The commit follows the single INSERT. Any failure before it reaches the catch with
            ' TransId still set.
            p_objCxn.CommitTrans()

            p_objCmd = Nothing
            p_objCxn.Close()
            p_objCxn = Nothing

        Catch e As Exception
            Call FreeDbContext(Nothing, p_objCmd, p_objCxn, TransId)

            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[15004]" & e.Message & "<!--" & e.StackTrace & "-->")
            Else
                RaiseComException("[15004]" & e.Message)
            End If
        Finally
            strIDCrean = Nothing
            strValue = Nothing
            p_strSQL = Nothing
        End Try
    End Sub


    ''' <summary>
    ''' Applies an edit to one mandate in a transaction and returns False once committed. The posted
    ''' MODIFINI must agree with a fresh VIR check (1 when a matching type-6 row exists, 2 when
    ''' none). With 1, only REFERENCE and IDCREAN change. With 2, the payee, payor, dates, migration
    ''' fields and description change as well. Rows whose STATUS is not 0 or 3 are left untouched by
    ''' the WHERE clause.
    ''' </summary>
    Public Function ImplModMandat(ByRef p_oValues As REQUESTDATA) As Boolean
        '******************************************************************************
        'Procedure:ImplModMandant
        '
        'Description: Start Mandat modification 
        '
        'Date : 21/10/05
        '******************************************************************************
        Dim p_strSQL As New StringBuilder("", 1024)
        Dim p_objCxn As New ADODB.Connection
        Dim p_objCmd As New ADODB.Command
        Dim blnSetStat2Integ As Boolean = False
        Dim objTmpRs As ADODB.Recordset = Nothing
        Dim arrSplitDate() As String
        Dim strIDCrean As String
        Dim strValue As String
        Dim TransId As Integer = 0
        Dim blnInCompRef As Boolean = False
        Dim blnInCompToleratedRef As Boolean = False

        '  1 : IDLASTACTION=1 + STATUS +  not already sent in batch not not put on REPAIR list in SOCIETAIRE Interface
        '          Possibility of modifying existing Mandat
        '  2 : IDLASTACTION=2 + STATUS=3
        '          Possibility of modifying tolerated Mandat
        ImplModMandat = True

        Try
            '-> Init Command
            Call InitCommand(p_objCmd, True)

            'Open database for creation
            '---------------------------------
            p_objCxn.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            p_objCxn.Open(Dsn_Fi)

            '-> Init Connection values
            Call InitConnection(p_objCxn)

            '-> Init Command
            p_objCmd.ActiveConnection = p_objCxn

            If Not IsMdtAccess(Entity_Name, p_objCmd, "PAYMDTE") Then
                Call RaiseComException("IDS_MDTE_ACCESS_ERROR")
            End If

            ' Here the transaction begins after the access check, so a refused user leaves TransId
            ' at 0.
            TransId = p_objCxn.BeginTrans()

            ' MODIFINI must be posted back: it is the value ImplViewMandat produced. A missing
            ' value is refused with IDS_MDTE_WRONG_MODIF_TYPE.
            If p_oValues.Item("MODIFINI") Is Nothing Then
                Call RaiseComException("IDS_MDTE_WRONG_MODIF_TYPE")
            End If

            If Dsn_FiType = 1 Then
                p_strSQL.Append("SELECT TOP 1 IDTRSVIR FROM VIR WHERE VIR.VIR_TYPE = 6 AND VIR.STATUS NOT IN (3,5,7,13,18) AND VIR.IDMANDAT = ")
                ' CLng validates MDTID and keeps it numeric. A missing MDTID fails at ToString.
                p_strSQL.Append(CLng(p_oValues.Item("MDTID").ToString()))
                p_strSQL.Append(" AND VIR.VPNAME = '")
                p_strSQL.Append(Entity_Name)
                p_strSQL.Append("'")
            Else
                p_strSQL.Append("SELECT IDTRSVIR FROM VIR WHERE VIR.VIR_TYPE = 6 AND VIR.STATUS NOT IN (3,5,7,13,18) AND VIR.IDMANDAT = ")
                p_strSQL.Append(CLng(p_oValues.Item("MDTID").ToString()))
                p_strSQL.Append(" AND VIR.VPNAME = '")
                p_strSQL.Append(Entity_Name)
                p_strSQL.Append("' AND ROWNUM = 1")
            End If

            p_objCmd.CommandText = p_strSQL.ToString
            p_strSQL.Remove(0, p_strSQL.Length)

            objTmpRs = p_objCmd.Execute()

            ' Compares the posted MODIFINI with the current state. A VIR row now requires 1 and no
            ' row requires 2, so a form opened before that state changed is refused with
            ' IDS_MDTE_INCOMP_MODIF_TYPE.
            If Not objTmpRs.EOF Then
                ' If mandate modification allowed
                '   If MODIFINI=1
                '       OK
                '   Else MODIFINI=2
                '       System error
                If String.Compare(p_oValues.Item("MODIFINI").ToString(), "1") <> 0 Then
                    Call RaiseComException("IDS_MDTE_INCOMP_MODIF_TYPE")
                End If
            Else
                ' else mandate modification not allowed
                '   If MODIFINI=2
                '       OK
                '   Else
                '       System error
                If String.Compare(p_oValues.Item("MODIFINI").ToString(), "2") <> 0 Then
                    Call RaiseComException("IDS_MDTE_INCOMP_MODIF_TYPE")
                End If
            End If

            objTmpRs.Close()


            ' The two flags exclude each other because MODIFINI is compared with two different
            ' strings. blnInCompRef selects the restricted edit and blnInCompToleratedRef the full
            ' one.
            If String.Compare(p_oValues.Item("MODIFINI").ToString(), "1") = 0 Then
                blnInCompRef = True
            End If

            If String.Compare(p_oValues.Item("MODIFINI").ToString(), "2") = 0 Then
                blnInCompToleratedRef = True
            End If

            '***************************************************************************************************
            '* mandate modification not allowed                                                                *
            '* - PAYE field is modified                                                                        *
            '* - Mandate allready sent                                                                         *
            '***************************************************************************************************

            'MISE A JOUR DES INFORMATIONS DU MANDATS
            p_strSQL.Append("UPDATE MANDAT SET ID_LAST_ACTION = 1,")

            ' REFERENCE fills the slot right after "ID_LAST_ACTION = 1," so it has no leading
            ' comma; every later SET item starts with one.
            If blnInCompRef OrElse blnInCompToleratedRef Then
                If p_oValues.Item("REF") Is Nothing Then
                    p_strSQL.Append("REFERENCE = N' '")
                Else
                    p_strSQL.Append("REFERENCE = N'")
                    p_strSQL.Append(p_oValues.Item("REF").ToString.Replace("'", "''"))
                    p_strSQL.Append("'")
                End If
            End If

            ' Only the full edit may change REFBEFMIGR and PAYE. Missing values become a single
            ' space.
            If blnInCompToleratedRef Then


                If p_oValues.Item("REFOLD") Is Nothing Then
                    p_strSQL.Append(",REFBEFMIGR = N' '")
                Else
                    p_strSQL.Append(",REFBEFMIGR = N'")
                    p_strSQL.Append(p_oValues.Item("REFOLD").ToString.Replace("'", "''"))
                    p_strSQL.Append("'")
                End If

                If p_oValues.Item("PAYE") Is Nothing Then
                    p_strSQL.Append(",PAYE = N' '")
                Else
                    p_strSQL.Append(",PAYE = N'")
                    p_strSQL.Append(p_oValues.Item("PAYE").ToString.Replace("'", "''"))
                    p_strSQL.Append("'")
                End If

            End If

            ' IDCREAN is rebuilt exactly as in ImplCreateMandat, in both edit modes.
            If blnInCompToleratedRef OrElse blnInCompRef Then
                'Mise a jour entreprise
                If p_oValues.Item("COUNTRY") Is Nothing Then
                    strValue = ""
                    strIDCrean = strValue.PadRight(2, CType(" ", Char))
                Else
                    strIDCrean = p_oValues.Item("COUNTRY").ToString()
                End If

                If p_oValues.Item("KEY") Is Nothing Then
                    strValue = ""
                    strIDCrean = strIDCrean & strValue.PadRight(2, CType(" ", Char))
                Else
                    strIDCrean = strIDCrean & p_oValues.Item("KEY").ToString.PadRight(2, CType(" ", Char))
                End If

                If p_oValues.Item("CODE") Is Nothing Then
                    strValue = ""
                    strIDCrean = strIDCrean & strValue.PadRight(3, CType(" ", Char))
                Else
                    strIDCrean = strIDCrean & p_oValues.Item("CODE").ToString.PadRight(3, CType(" ", Char))
                End If

                If p_oValues.Item("ID") IsNot Nothing Then
                    strIDCrean = strIDCrean & p_oValues.Item("ID").ToString
                End If

                p_strSQL.Append(",IDCREAN = N'")
                p_strSQL.Append(strIDCrean.Replace("'", "''"))
                p_strSQL.Append("'")

            End If


            ' Payor, signing date, migration flag and date, and description change only in the
            ' full edit. Dates use the locale order and zero padding of ImplCreateMandat.
            If blnInCompToleratedRef Then
                'Mise a jour payeur
                If p_oValues.Item("PAYEUR") Is Nothing Then
                    p_strSQL.Append(",PAYEUR = N' '")
                Else
                    p_strSQL.Append(",PAYEUR = N'")
                    p_strSQL.Append(p_oValues.Item("PAYEUR").ToString.Replace("'", "''"))
                    p_strSQL.Append("'")
                End If

                'Mise a jour date de signature
                If p_oValues.Item("DATESIGN") Is Nothing Then
                    p_strSQL.Append(",DATE_SIGN = NULL")
                Else
                    p_strSQL.Append(",DATE_SIGN = {ts '")
                    arrSplitDate = p_oValues.Item("DATESIGN").ToString.Split("/"c)
                    Call m_NormDateParts(arrSplitDate)
                    p_strSQL.Append(arrSplitDate(2))
                    p_strSQL.Append("-")
                    If GetThreadLocale() = 1033 Then ' MM/dd/yyyy
                        If arrSplitDate(0).Length = 1 Then
                            p_strSQL.Append("0")
                        End If
                        p_strSQL.Append(arrSplitDate(0))
                        p_strSQL.Append("-")
                        If arrSplitDate(1).Length = 1 Then
                            p_strSQL.Append("0")
                        End If
                        p_strSQL.Append(arrSplitDate(1))
                    Else
                        If arrSplitDate(1).Length = 1 Then
                            p_strSQL.Append("0")
                        End If
                        p_strSQL.Append(arrSplitDate(1))
                        p_strSQL.Append("-")
                        If arrSplitDate(0).Length = 1 Then
                            p_strSQL.Append("0")
                        End If
                        p_strSQL.Append(arrSplitDate(0))
                    End If
                    p_strSQL.Append(" 00:00:00'}")
                End If

                'Mise a jour date de migration
                If p_oValues.Item("DATEMIGROPT") Is Nothing Then
                    p_strSQL.Append(",DATE_MIGR_FLAG=NULL")
                Else
                    p_strSQL.Append(",DATE_MIGR_FLAG=")
                    p_strSQL.Append(CInt(p_oValues.Item("DATEMIGROPT").ToString()))
                End If

                ' DATE_MIGR becomes NULL when DATEMIGR or DATEMIGROPT is missing, or when
                ' DATEMIGROPT is "0". Otherwise the date is parsed like DATESIGN.
                If p_oValues.Item("DATEMIGR") Is Nothing OrElse p_oValues.Item("DATEMIGROPT") Is Nothing Then
                    p_strSQL.Append(",DATE_MIGR=NULL")
                Else

                    If String.Compare(p_oValues.Item("DATEMIGROPT").ToString(), "0") = 0 Then
                        p_strSQL.Append(",DATE_MIGR=NULL")
                    Else
                        p_strSQL.Append(",DATE_MIGR={ts '")
                        arrSplitDate = p_oValues.Item("DATEMIGR").ToString.Split("/"c)
                        Call m_NormDateParts(arrSplitDate)
                        p_strSQL.Append(arrSplitDate(2))
                        p_strSQL.Append("-")
                        If GetThreadLocale() = 1033 Then ' MM/dd/yyyy
                            If arrSplitDate(0).Length = 1 Then
                                p_strSQL.Append("0")
                            End If
                            p_strSQL.Append(arrSplitDate(0))
                            p_strSQL.Append("-")
                            If arrSplitDate(1).Length = 1 Then
                                p_strSQL.Append("0")
                            End If
                            p_strSQL.Append(arrSplitDate(1))
                        Else
                            If arrSplitDate(1).Length = 1 Then
                                p_strSQL.Append("0")
                            End If
                            p_strSQL.Append(arrSplitDate(1))
                            p_strSQL.Append("-")
                            If arrSplitDate(0).Length = 1 Then
                                p_strSQL.Append("0")
                            End If
                            p_strSQL.Append(arrSplitDate(0))
                        End If
                        p_strSQL.Append(" 00:00:00'}")
                    End If
                End If

                'Mise a jour descriptif du contrat
                If p_oValues.Item("CNTDESC") Is Nothing Then
                    p_strSQL.Append(",CNT_DESC=NULL")
                Else
                    p_strSQL.Append(",CNT_DESC=N'")
                    p_strSQL.Append(p_oValues.Item("CNTDESC").ToString().Replace("'", "''"))
                    p_strSQL.Append("'")
                End If

            End If

            ' The last-action user and reason are written in both modes. A missing MOTIF sets
            ' MOTIF_LAST_MODIF to NULL.
            p_strSQL.Append(",VUNAME_LAST_ACTION = '")
            p_strSQL.Append(User_Name)
            p_strSQL.Append("'")
            p_strSQL.Append(",FULLVUNAME_LAST_ACTION = N'")
            p_strSQL.Append(FullUser_Name.Replace("'", "''"))
            p_strSQL.Append("'")

            'Mise a jour motif de derniere modif
            If p_oValues.Item("MOTIF") Is Nothing Then
                p_strSQL.Append(",MOTIF_LAST_MODIF = NULL")
            Else
                p_strSQL.Append(",MOTIF_LAST_MODIF = N'")
                p_strSQL.Append(p_oValues.Item("MOTIF").ToString.Replace("'", "''"))
                p_strSQL.Append("'")
            End If

            'ETAT DU MANDAT
            If p_oValues.Item("INCOMP") Is Nothing Then
                ' Status rule: INCOMP "OK" sets 3 at once. Otherwise a user without
                ' Validating_Privilege sets 0. A user with it leaves STATUS alone here and gets
                ' the second UPDATE below, which sets 1.
                If Validating_Privilege Then
                    blnSetStat2Integ = True
                Else
                    p_strSQL.Append(",STATUS = 0")
                End If
            Else
                If (String.Compare(p_oValues.Item("INCOMP").ToString(), "OK") = 0) Then
                    p_strSQL.Append(",STATUS = 3")
                Else
                    If Validating_Privilege Then
                        blnSetStat2Integ = True
                    Else
                        p_strSQL.Append(",STATUS = 0")
                    End If
                End If
            End If

            ' With the STATUS in (0,3) filter, mandates in any other state are not updated. The
            ' affected row count is not checked, so the method still ends with False.
            p_strSQL.Append(" WHERE STATUS in (0,3) AND IDMANDAT =")
            p_strSQL.Append(CLng(p_oValues.Item("MDTID").ToString()))
            p_strSQL.Append(" AND VPNAME = '")
            p_strSQL.Append(Entity_Name)
            p_strSQL.Append("'")

            p_objCmd.CommandText = p_strSQL.ToString
            p_strSQL.Remove(0, p_strSQL.Length)
            p_objCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

            ' The second statement runs in the same transaction and re-checks STATUS in (0,3). It
            ' records ID_LAST_ACTION 8 and an empty reason, overwriting what the first statement
            ' set.
            If blnSetStat2Integ Then
                p_strSQL.Append("UPDATE MANDAT SET STATUS = 1")
                p_strSQL.Append(", ID_LAST_ACTION = 8")
                p_strSQL.Append(", MOTIF_LAST_MODIF = ''")
                p_strSQL.Append(", VUNAME_LAST_ACTION = '")
                p_strSQL.Append(User_Name)
                p_strSQL.Append("'")
                p_strSQL.Append(", FULLVUNAME_LAST_ACTION = N'")
                p_strSQL.Append(FullUser_Name.Replace("'", "''"))
                p_strSQL.Append("'")
                p_strSQL.Append(" WHERE STATUS in (0,3) AND IDMANDAT = ")
                p_strSQL.Append(CLng(p_oValues.Item("MDTID").ToString))
                p_strSQL.Append(" AND VPNAME = '")
                p_strSQL.Append(Entity_Name)
                p_strSQL.Append("'")

                p_objCmd.CommandText = p_strSQL.ToString
                p_strSQL.Remove(0, p_strSQL.Length)
                p_objCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
            End If


            ' Both statements commit together. The method then returns False, its success value.
            p_objCxn.CommitTrans()

            p_objCmd = Nothing
            p_objCxn.Close()
            p_objCxn = Nothing

            ImplModMandat = False

        Catch e As Exception
            Call FreeDbContext(Nothing, p_objCmd, p_objCxn, TransId)

            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[15007]" & e.Message & "<!--" & e.StackTrace & "-->")
            Else
                RaiseComException("[15007]" & e.Message)
            End If
        Finally
            p_strSQL = Nothing
            strIDCrean = Nothing
            strValue = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Moves the selected mandates to p_iStatus, recording an action code and reason. Each target
    ''' accepts only some current statuses: 0 from 1 (action 5); 1, 2 and 4 from 0 (actions 4, 3 and
    ''' 6); 5 from 2 or 4 (action 7). Rows in other states are skipped by the WHERE filter. The
    ''' selection is either ALL, using the Base64 id query from ImplLstMandats, or explicit tags
    ''' delivered by goAsyncMode.
    ''' </summary>
    Public Function ImplChgStatusMandat(ByRef p_oValues As REQUESTDATA, ByVal p_iStatus As Integer) As Boolean
        '******************************************************************************
        'Procedure:ImplChgStatusMandant
        '
        'Description: Mandat StatusChange 
        '
        'Date : 21/10/05
        '******************************************************************************
        Dim p_strSQL As New StringBuilder("", 1024)
        Dim p_strLstNbRef As String = ""
        Dim p_strLstNbRefRmv As String = ""
        Dim p_strLstNbRefAll As String = ""
        Dim p_strNbRefRq As String = ""
        Dim p_strValue As New StringBuilder("", 2048)
        Dim arrTagValue() As String = Nothing
        Dim p_objCxn As New ADODB.Connection
        Dim p_objCmd As New ADODB.Command
        Dim intI As Integer
        Dim intPos As Integer
        Dim TransId As Integer = 0
        Dim strStatus As String = ""
        Dim strMotif As String = ""
        Dim strLastAction As String = ""

        ImplChgStatusMandat = True

        Try
            ' generate lastaction and  incoming status
            If p_oValues.Item("CAUSE") IsNot Nothing Then
                ' CAUSE becomes MOTIF_LAST_MODIF. Without it the reason is an empty N'' string.
                strMotif = p_oValues.Item("CAUSE").ToString()
            End If

            If p_iStatus = 0 Then
                strLastAction = "5"
                strStatus = "1"

            ElseIf p_iStatus = 1 Then
                strLastAction = "4"
                strStatus = "0"

            ElseIf p_iStatus = 2 Then
                strLastAction = "3"
                strStatus = "0"

            ElseIf p_iStatus = 4 Then
                strLastAction = "6"
                strStatus = "0"

            ElseIf p_iStatus = 5 Then
                strLastAction = "7"
                ' strStatus is pasted inside STATUS in (...), so it may list several values, as
                ' here.
                strStatus = "2,4"

            Else
                ' Any other target, including 3, goes to RaiseComException with ERROR1 before a
                ' connection is opened.
                Call RaiseComException(ERROR1)
            End If

            Call InitCommand(p_objCmd, True)

            'Open database for creation
            '---------------------------------
            p_objCxn.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            p_objCxn.Open(Dsn_Fi)

            '-> Init Connection values
            Call InitConnection(p_objCxn)

            p_objCmd.ActiveConnection = p_objCxn

            If Not IsMdtAccess(Entity_Name, p_objCmd, "PAYMDTE") Then
                Call RaiseComException("IDS_MDTE_ACCESS_ERROR")
            End If

            'Recuperation de la reference associee
            If p_oValues.Item("NB_REF") IsNot Nothing Then
                p_strLstNbRef = p_oValues.Item("NB_REF").ToString()
            End If

            If p_oValues.Item("NB_REF_RMV") IsNot Nothing Then
                p_strLstNbRefRmv = p_oValues.Item("NB_REF_RMV").ToString()
            End If

            If p_oValues.Item("NB_REF_ALL") IsNot Nothing Then
                p_strLstNbRefAll = p_oValues.Item("NB_REF_ALL").ToString()
            End If


            If p_oValues.Item("NB_REF_RQ") IsNot Nothing Then
                ' NB_REF_RQ is the id query ImplLstMandats encoded. Once decoded it becomes a
                ' subquery inside IN (...).
                p_strNbRefRq = Base64ToTxt(p_oValues.Item("NB_REF_RQ").ToString())
            End If

            ' goAsyncMode receives the selection strings and fills p_strValue and arrTagValue by
            ' reference. Its Boolean result is ignored here, so the change always runs
            ' synchronously.
            Call goAsyncMode(p_strLstNbRefAll, p_strNbRefRq, p_strLstNbRefRmv, p_strLstNbRef, p_strValue, arrTagValue, p_objCmd, "MANDAT", "MANDAT.IDMANDAT", "", False)

            ' The transaction begins after goAsyncMode, so only the updates run inside it.
            TransId = p_objCxn.BeginTrans

            ' With ALL selected, the whole filtered list is changed by one statement, minus the
            ' ids left in p_strValue, which are excluded with NOT IN. An empty decoded query
            ' changes nothing.
            If (String.Compare(p_strLstNbRefAll, "ALL") = 0) Then
                'FROM screen ALL selected
                If Not String.IsNullOrEmpty(p_strNbRefRq) Then

                    p_strSQL.Append("UPDATE MANDAT SET ID_LAST_ACTION = ")
                    p_strSQL.Append(strLastAction)
                    p_strSQL.Append(",STATUS = ")
                    p_strSQL.Append(p_iStatus.ToString)
                    p_strSQL.Append(", MOTIF_LAST_MODIF = N'")
                    p_strSQL.Append(strMotif.Replace("'", "''"))
                    p_strSQL.Append("'")

                    '-update audit trail
                    p_strSQL.Append(", VUNAME_LAST_ACTION = '")
                    p_strSQL.Append(User_Name)
                    p_strSQL.Append("'")
                    p_strSQL.Append(", FULLVUNAME_LAST_ACTION = N'")
                    p_strSQL.Append(FullUser_Name.Replace("'", "''"))
                    p_strSQL.Append("'")

                    p_strSQL.Append(" WHERE MANDAT.IDMANDAT in (")
                    p_strSQL.Append(p_strNbRefRq)
                    p_strSQL.Append(") AND STATUS in (")
                    p_strSQL.Append(strStatus)
                    p_strSQL.Append(") AND MANDAT.VPNAME = '")
                    p_strSQL.Append(Entity_Name)
                    p_strSQL.Append("' ")
                    ' Length is an Integer used as a condition; with Option Strict Off any
                    ' non-zero length counts as True.
                    If p_strValue.Length Then
                        p_strSQL.Append(" and MANDAT.IDMANDAT not in (")
                        p_strSQL.Append(p_strValue.ToString)
                        p_strSQL.Append(")")
                    End If

                    p_objCmd.CommandText = p_strSQL.ToString
                    p_objCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                End If

            Else
                ' Explicit selection. Each tag from index 1 on has the form "name=id", and the
                ' text after the first '=' is the id. Example: "ref=42" has '=' at index 3, so
                ' Substring(4, 6 - 1 - 3) gives "42".
                For intI = 1 To arrTagValue.GetLength(0) - 1

                    ' get mandat id from list and check if the group of nbrefs is < 500 
                    ' else update
                    intPos = arrTagValue(intI).IndexOf("="c)
                    If p_strValue.Length = 0 Then
                        p_strValue.Append(arrTagValue(intI).Substring(intPos + 1, arrTagValue(intI).Length - 1 - intPos))
                    Else
                        p_strValue.Append(",")
                        p_strValue.Append(arrTagValue(intI).Substring(intPos + 1, arrTagValue(intI).Length - 1 - intPos))
                    End If

                    ' Ids collect into a comma list that is flushed as one UPDATE once it passes
                    ' 2500 characters or at the last tag, which keeps each IN list bounded. With
                    ' three short ids, only the last tag triggers the single statement.
                    If (p_strValue.Length > 2500 Or intI = (arrTagValue.GetLength(0) - 1)) Then
                        p_strSQL.Append("UPDATE MANDAT SET ID_LAST_ACTION = ")
                        p_strSQL.Append(strLastAction)
                        p_strSQL.Append(",STATUS = ")
                        p_strSQL.Append(p_iStatus.ToString)
                        p_strSQL.Append(", MOTIF_LAST_MODIF = N'")
                        p_strSQL.Append(strMotif.Replace("'", "''"))
                        p_strSQL.Append("'")

                        '-update audit trail
                        p_strSQL.Append(", VUNAME_LAST_ACTION = '")
                        p_strSQL.Append(User_Name)
                        p_strSQL.Append("'")
                        p_strSQL.Append(", FULLVUNAME_LAST_ACTION = N'")
                        p_strSQL.Append(FullUser_Name.Replace("'", "''"))
                        p_strSQL.Append("'")

                        p_strSQL.Append(" WHERE MANDAT.IDMANDAT in (")
                        p_strSQL.Append(p_strValue.ToString())
                        p_strSQL.Append(") AND STATUS in (")
                        p_strSQL.Append(strStatus)
                        p_strSQL.Append(") AND MANDAT.VPNAME = '")
                        p_strSQL.Append(Entity_Name)
                        p_strSQL.Append("' ")

                        p_objCmd.CommandText = p_strSQL.ToString
                        p_strSQL.Remove(0, p_strSQL.Length)

                        p_objCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                        ' The id list is emptied after each flush, so the next batch starts
                        ' without a leading comma.
                        p_strValue.Remove(0, p_strValue.Length)
                    End If
                Next
            End If

            ' Every batch shares one transaction and is committed here together.
            p_objCxn.CommitTrans()

            p_objCmd = Nothing
            p_objCxn.Close()
            p_objCxn = Nothing

            ImplChgStatusMandat = False

        Catch e As Exception
            Call FreeDbContext(Nothing, p_objCmd, p_objCxn, TransId)

            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[15009]" & e.Message & "<!--" & e.StackTrace & "-->")
            Else
                RaiseComException("[15009]" & e.Message)
            End If
        Finally
            p_strSQL = Nothing
            p_strValue = Nothing
            strStatus = Nothing
            strLastAction = Nothing
            strMotif = Nothing

        End Try
    End Function

    ''' <summary>
    ''' Lists the history rows of one mandate from MANDATHST, newest first by IDMANDATHST, after
    ''' GetPagination's XML. The &lt;hstmdt&gt; element is written even when there are no rows.
    ''' Paging happens in memory: the full result is fetched and the rows before the page are
    ''' skipped with Move.
    ''' </summary>
    Public Function ImplHstMandats(ByVal p_strIdMandat As String, ByVal p_strCurrentPage As String, ByVal p_strPageSize As String, Optional ByVal p_strNbRef As String = "", Optional ByVal p_strNbRefRmv As String = "", Optional ByVal p_NbRefAll As String = "") As String
        '******************************************************************************
        'Procedure:ImplHstMandats
        '
        'Description: Get History of mandats
        '
        'Date : 22/06/05
        '******************************************************************************
        Dim p_strXml As New StringBuilder("", 4096)
        Dim strSQLWhere As New StringBuilder("", 1024)
        Dim strSQL As New StringBuilder("", 1024)
        Dim objCxn As New ADODB.Connection
        Dim objCmd As New ADODB.Command
        Dim objRs As ADODB.Recordset = Nothing
        Dim vntData As System.Array
        Dim intI As Integer

        ImplHstMandats = ""

        Try
            '-> Init Command
            Call InitCommand(objCmd, True)

            'Open database 
            '-------------
            objCxn.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            objCxn.Open(Dsn_Fi)

            'Init Connection values
            Call InitConnection(objCxn)

            '-> Init Connection for Command
            objCmd.ActiveConnection = objCxn

            If Not IsMdtAccess(Entity_Name, objCmd, "PAYMDTE") Then
                Call RaiseComException("IDS_MDTE_ACCESS_ERROR")
            End If

            ' CLng validates and normalises the id, which then appears in both queries and in the
            ' id attribute.
            p_strIdMandat = CLng(p_strIdMandat).ToString()
            strSQLWhere.Append("SELECT COUNT(*) AS NUMELMNT FROM MANDATHST ")
            strSQLWhere.Append(" LEFT OUTER JOIN ENTITE ON MANDATHST.PAYE = ENTITE.VPNAME")
            strSQLWhere.Append(" LEFT OUTER JOIN BENEF ON BENEF.BENEF_NAME = MANDATHST.PAYEUR AND BENEF.VPNAME = MANDATHST.VPNAME")
            strSQLWhere.Append(" WHERE MANDATHST.VPNAME = '")
            strSQLWhere.Append(Entity_Name)
            strSQLWhere.Append("' AND MANDATHST.IDMANDAT = ")
            strSQLWhere.Append(p_strIdMandat)

            ' Column order sets the indexes: 0 REFERENCE, 1 ENTITE.NOM, 2 IDCREAN, 3 PAYEUR, 4
            ' DATE_TIME_CREA, 5 FULLVUNAME, 6 STATUS, 7 BENEF_LABEL, 8 to 15 the BENEF details, 16
            ' MOTIF_LAST_MODIF, 17 IDACTION, 18 REFBEFMIGR.
            strSQL.Append("SELECT MANDATHST.REFERENCE,ENTITE.NOM,MANDATHST.IDCREAN,MANDATHST.PAYEUR,MANDATHST.DATE_TIME_CREA,MANDATHST.FULLVUNAME,MANDATHST.STATUS,BENEF.BENEF_LABEL,")
            strSQL.Append("BENEF.BENEF_COUNTRY,BENEF.BENEF_BANK_NAME,")
            strSQL.Append("BENEF.BENEF_BANK_COUNTRY,BENEF.BENEF_BIC_CODE,")
            strSQL.Append("BENEF.BENEF_RIB_TYPE,BENEF.BENEF_TOWN,")
            strSQL.Append("BENEF.BENEF_BANK_TOWN,BENEF.BENEF_RIB,MANDATHST.MOTIF_LAST_MODIF,MANDATHST.IDACTION,MANDATHST.REFBEFMIGR")
            strSQL.Append(" FROM MANDATHST")
            strSQL.Append(" LEFT OUTER JOIN ENTITE ON MANDATHST.PAYE = ENTITE.VPNAME")
            strSQL.Append(" LEFT OUTER JOIN BENEF ON BENEF.BENEF_NAME = MANDATHST.PAYEUR AND BENEF.VPNAME = MANDATHST.VPNAME")
            strSQL.Append(" WHERE MANDATHST.VPNAME = '")
            strSQL.Append(Entity_Name)
            strSQL.Append("' AND MANDATHST.IDMANDAT = ")
            strSQL.Append(p_strIdMandat)
            strSQL.Append(" ORDER BY MANDATHST.IDMANDATHST DESC")

            ' The count query keeps the same joins and filter as the list, so the page count
            ' matches the history rows.
            p_strXml.Append(GetPagination(p_strCurrentPage, p_strPageSize, strSQLWhere.ToString, objCmd, ""))

            objCmd.CommandText = strSQL.ToString
            strSQL.Remove(0, strSQL.Length)
            objRs = objCmd.Execute()

            ' The id attribute uses the CLng-normalised id, so it holds digits only and needs no
            ' escaping.
            p_strXml.Append("<hstmdt id=""")
            p_strXml.Append(p_strIdMandat)
            p_strXml.Append(""">")

            If Not objRs.EOF Then

                ' Page n of size s skips (n - 1) × s rows; for example page 3 of size 20 moves
                ' past 40 rows, and GetRows then reads at most 20. With no page number, the first
                ' s rows are read. The page size must be numeric in both cases.
                If Not String.IsNullOrEmpty(p_strCurrentPage) Then
                    objRs.Move((CInt(p_strCurrentPage) - 1) * CInt(p_strPageSize), Type.Missing)
                    vntData = objRs.GetRows(CInt(p_strPageSize), Type.Missing, Type.Missing)
                Else
                    vntData = objRs.GetRows(CInt(p_strPageSize), Type.Missing, Type.Missing)
                End If

                objRs.Close()
                objRs = Nothing

                For intI = 0 To vntData.GetLength(1) - 1
                    p_strXml.Append("<row>")
                    p_strXml.Append("<ref><![CDATA[")
                    p_strXml.Append(vntData.GetValue(0, intI).ToString())
                    p_strXml.Append("]]></ref>")
                    p_strXml.Append("<paye><![CDATA[")
                    p_strXml.Append(vntData.GetValue(1, intI).ToString())
                    p_strXml.Append("]]></paye>")
                    p_strXml.Append("<idcrean><![CDATA[")
                    p_strXml.Append(vntData.GetValue(2, intI).ToString())
                    p_strXml.Append("]]></idcrean>")
                    p_strXml.Append("<payeur><![CDATA[")
                    p_strXml.Append(vntData.GetValue(3, intI).ToString())
                    p_strXml.Append("]]></payeur>")
                    p_strXml.Append("<datecrea>")

                    ' History timestamps keep the time: month-first with HH:mm:ss for locale 1033,
                    ' day-first otherwise.
                    If GetThreadLocale() = 1033 Then
                        p_strXml.Append(CDate(vntData.GetValue(4, intI)).ToString("MM/dd/yyyy HH:mm:ss"))
                    Else
                        p_strXml.Append(CDate(vntData.GetValue(4, intI)).ToString("dd/MM/yyyy HH:mm:ss"))
                    End If

                    p_strXml.Append("</datecrea>")
                    p_strXml.Append("<user><![CDATA[")
                    p_strXml.Append(vntData.GetValue(5, intI).ToString())
                    p_strXml.Append("]]></user>")
                    p_strXml.Append("<status>")
                    p_strXml.Append(vntData.GetValue(6, intI).ToString())
                    p_strXml.Append("</status>")
                    p_strXml.Append("<benef_label><![CDATA[")
                    p_strXml.Append(vntData.GetValue(7, intI).ToString())
                    p_strXml.Append("]]></benef_label>")
                    p_strXml.Append("<FormatToolTipPay>")
                    p_strXml.Append("<benef_country><![CDATA[")
                    p_strXml.Append(vntData.GetValue(8, intI).ToString())
                    p_strXml.Append("]]></benef_country>")
                    p_strXml.Append("<benef_bank_name><![CDATA[")
                    p_strXml.Append(vntData.GetValue(9, intI).ToString())
                    p_strXml.Append("]]></benef_bank_name>")
                    p_strXml.Append("<benef_bank_country><![CDATA[")
                    p_strXml.Append(vntData.GetValue(10, intI).ToString())
                    p_strXml.Append("]]></benef_bank_country>")
                    p_strXml.Append("<benef_bic_code><![CDATA[")
                    p_strXml.Append(vntData.GetValue(11, intI).ToString())
                    p_strXml.Append("]]></benef_bic_code>")
                    p_strXml.Append("<benef_rib_type>")
                    p_strXml.Append(vntData.GetValue(12, intI).ToString())
                    p_strXml.Append("</benef_rib_type>")
                    p_strXml.Append("<benef_town><![CDATA[")
                    p_strXml.Append(vntData.GetValue(13, intI).ToString())
                    p_strXml.Append("]]></benef_town>")
                    p_strXml.Append("<benef_bank_town><![CDATA[")
                    p_strXml.Append(vntData.GetValue(14, intI).ToString())
                    p_strXml.Append("]]></benef_bank_town>")
                    p_strXml.Append("<benef_rib><![CDATA[")
                    p_strXml.Append(vntData.GetValue(15, intI).ToString())
                    p_strXml.Append("]]></benef_rib>")
                    p_strXml.Append("</FormatToolTipPay>")
                    ' m carries the reason, a the action id, and oldref the reference before
                    ' migration.
                    p_strXml.Append("<m><![CDATA[")
                    p_strXml.Append(vntData.GetValue(16, intI).ToString())
                    p_strXml.Append("]]></m>")
                    p_strXml.Append("<a>")
                    p_strXml.Append(vntData.GetValue(17, intI).ToString())
                    p_strXml.Append("</a>")
                    p_strXml.Append("<oldref><![CDATA[")
                    p_strXml.Append(vntData.GetValue(18, intI).ToString())
                    p_strXml.Append("]]></oldref>")
                    p_strXml.Append("</row>")
                Next

            Else
                objRs = Nothing
            End If
            ' The closing tag is written on both branches, so the element is always complete.
            p_strXml.Append("</hstmdt>")


            objCmd = Nothing

            objCxn.Close()
            objCxn = Nothing

            ImplHstMandats = p_strXml.ToString

        Catch e As Exception
            Call FreeDbContext(objRs, objCmd, objCxn, 0)

            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[15010]" & e.Message & "<!--" & e.StackTrace & "-->")
            Else
                RaiseComException("[15010]" & e.Message)
            End If
        Finally

            'Clear objects
            '--------------
            strSQLWhere = Nothing
            strSQL = Nothing
        End Try
    End Function


    ''' <summary>
    ''' Deletes the selected AP rows of the entity that have STATUS 0 and APTYPE 0, all in one
    ''' transaction, and returns False once committed. Selection works as in ImplChgStatusMandat:
    ''' ALL with the decoded query minus p_strValue, or explicit tags in batches flushed past 2500
    ''' characters. goAsyncMode is given AP and AP.IDAP as its table and key.
    ''' </summary>
    Public Function ImplDelMandat(ByRef p_oValues As REQUESTDATA) As Boolean
        '******************************************************************************
        'Procedure:ImplDelMandat
        '
        'Description: Suppress AP from Database
        '
        'Date : 22/06/05
        '******************************************************************************
        Dim p_strSQL As New StringBuilder("", 1024)
        Dim p_strLstNbRef As String = ""
        Dim p_strLstNbRefRmv As String = ""
        Dim p_strLstNbRefAll As String = ""
        Dim p_strNbRefRq As String = ""
        Dim p_strValue As New StringBuilder("", 2048)
        Dim arrTagValue() As String = Nothing
        Dim p_objCxn As New ADODB.Connection
        Dim p_objCmd As New ADODB.Command
        Dim intI As Integer
        Dim intPos As Integer
        Dim TransId As Integer = 0
        ImplDelMandat = True

        Try

            Call InitCommand(p_objCmd, True)

            p_objCxn.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            p_objCxn.Open(Dsn_Fi)

            '-> Init Connection values
            Call InitConnection(p_objCxn)

            p_objCmd.ActiveConnection = p_objCxn

            If Not IsMdtAccess(Entity_Name, p_objCmd, "PAYMDTE") Then
                Call RaiseComException("IDS_MDTE_ACCESS_ERROR")
            End If

            'Recuperation de la reference associee
            If p_oValues.Item("NB_REF") IsNot Nothing Then
                p_strLstNbRef = p_oValues.Item("NB_REF").ToString()
            End If

            If p_oValues.Item("NB_REF_RMV") IsNot Nothing Then
                p_strLstNbRefRmv = p_oValues.Item("NB_REF_RMV").ToString()
            End If

            If p_oValues.Item("NB_REF_ALL") IsNot Nothing Then
                p_strLstNbRefAll = p_oValues.Item("NB_REF_ALL").ToString()
            End If


            If p_oValues.Item("NB_REF_RQ") IsNot Nothing Then
                p_strNbRefRq = Base64ToTxt(p_oValues.Item("NB_REF_RQ").ToString())
            End If

            ' The Boolean result of goAsyncMode is ignored, so the delete always runs
            ' synchronously.
            Call goAsyncMode(p_strLstNbRefAll, p_strNbRefRq, p_strLstNbRefRmv, p_strLstNbRef, p_strValue, arrTagValue, p_objCmd, "AP", "AP.IDAP", "", False)

            TransId = p_objCxn.BeginTrans()

            If (String.Compare(p_strLstNbRefAll, "ALL") = 0) Then
                'FROM screen ALL selected
                If Not String.IsNullOrEmpty(p_strNbRefRq) Then

                    p_strSQL.Append("DELETE FROM AP ")
                    p_strSQL.Append(" WHERE STATUS = 0 AND AP.APTYPE = 0 AND AP.IDAP in (")
                    ' The decoded query text is placed inside IN (...) against AP.IDAP.
                    p_strSQL.Append(p_strNbRefRq)
                    p_strSQL.Append(") AND VPNAME = '")
                    p_strSQL.Append(Entity_Name)
                    p_strSQL.Append("' ")
                    If p_strValue.Length Then
                        p_strSQL.Append(" and AP.IDAP not in (")
                        p_strSQL.Append(p_strValue.ToString)
                        p_strSQL.Append(")")
                    End If

                    p_objCmd.CommandText = p_strSQL.ToString
                    p_objCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

                End If

            Else
                ' Same tag parsing as in ImplChgStatusMandat: ids after '=' from index 1 on,
                ' flushed once the list passes 2500 characters or at the last tag.
                For intI = 1 To arrTagValue.GetLength(0) - 1

                    ' get mandat id from list and check if the group of nbrefs is < 500 
                    ' else update
                    intPos = arrTagValue(intI).IndexOf("="c)
                    If p_strValue.Length = 0 Then
                        p_strValue.Append(arrTagValue(intI).Substring(intPos + 1, arrTagValue(intI).Length - 1 - intPos))
                    Else
                        p_strValue.Append(",")
                        p_strValue.Append(arrTagValue(intI).Substring(intPos + 1, arrTagValue(intI).Length - 1 - intPos))
                    End If

                    If (p_strValue.Length > 2500 Or intI = (arrTagValue.GetLength(0) - 1)) Then

                        p_strSQL.Append("DELETE FROM AP ")
                        p_strSQL.Append(" WHERE STATUS = 0 AND AP.APTYPE = 0 AND AP.IDAP in (")
                        p_strSQL.Append(p_strValue.ToString)
                        p_strSQL.Append(") AND VPNAME = '")
                        p_strSQL.Append(Entity_Name)
                        p_strSQL.Append("'")

                        p_objCmd.CommandText = p_strSQL.ToString
                        p_strSQL.Remove(0, p_strSQL.Length)

                        p_objCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                        p_strValue.Remove(0, p_strValue.Length)

                    End If

                Next
            End If

            p_objCxn.CommitTrans()

            p_objCmd = Nothing
            p_objCxn.Close()
            p_objCxn = Nothing

            ' This method has no Finally block, so the builders are released here and again in the
            ' catch.
            p_strSQL = Nothing
            p_strValue = Nothing

            ImplDelMandat = False

        Catch e As Exception
            Call FreeDbContext(Nothing, p_objCmd, p_objCxn, TransId)
            p_strSQL = Nothing
            p_strValue = Nothing

            If Not p_objCmd Is Nothing Then
                p_objCmd = Nothing
            End If

            If Not p_objCxn Is Nothing Then
                p_objCxn = Nothing
            End If

            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[15006]" & e.Message & "<!--" & e.StackTrace & "-->")
            Else
                RaiseComException("[15006]" & e.Message)
            End If
        End Try
    End Function


    ''' <summary>
    ''' Deletes a single mandate, only when it belongs to the entity and has STATUS 3. No
    ''' transaction is opened. A mandate in any other status stays in place, and no error is raised.
    ''' </summary>
    Public Sub ImplSuppMandat(ByVal p_strIdMandat As String)

        '******************************************************************************
        'Procedure:ImplSuppMandat
        '
        'Description: Suppression d'un mandat
        '
        'Date : 23/11/05
        '******************************************************************************

        Dim p_objCxn As New ADODB.Connection
        Dim p_objCmd As New ADODB.Command
        Dim strSQL As New StringBuilder("", 1024)

        Try
            ' Init Command 
            Call InitCommand(p_objCmd, True)

            'Open database for creation
            '---------------------------------
            p_objCxn.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            p_objCxn.Open(Dsn_Fi)

            '-> Init Connection values
            Call InitConnection(p_objCxn)

            p_objCmd.ActiveConnection = p_objCxn

            If Not IsMdtAccess(Entity_Name, p_objCmd, "PAYMDTE") Then
                Call RaiseComException("IDS_MDTE_ACCESS_ERROR")
            End If

            strSQL.Append("DELETE FROM MANDAT WHERE VPNAME = '")
            strSQL.Append(Entity_Name)
            strSQL.Append("' AND STATUS = 3 AND IDMANDAT = ")
            ' CLng validates the id and keeps it numeric in the DELETE.
            strSQL.Append(CLng(p_strIdMandat))

            p_objCmd.CommandText = strSQL.ToString()
            p_objCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

            p_objCmd = Nothing
            p_objCxn.Close()
            p_objCxn = Nothing

        Catch e As Exception
            Call FreeDbContext(Nothing, p_objCmd, p_objCxn, 0)

            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[15022]" & e.Message & "<!--" & e.StackTrace & "-->")
            Else
                RaiseComException("[15022]" & e.Message)
            End If
        Finally

            strSQL = Nothing

        End Try
    End Sub

    ''' <summary>
    ''' Fills the value table from one &lt;mandate&gt; fragment and, on the first call, the type
    ''' table read by FormatValue. Both tables are reused for every mandate of one import. The first
    ''' call, with an empty table, adds every key, including fixed values such as SOURCE 1, STATUS 1
    ''' and the entity. Later calls only reset IDMANDAT and PAYEUR_LABEL and overwrite the
    ''' XML-sourced keys, so VUNAME_CREA and FULLVUNAME_CREA keep their last values.
    ''' </summary>
    Private Sub m_GetMandatValue(ByRef p_oHashMandatValue As Hashtable, ByRef p_objXmlDoc As XPathNavigator, ByRef p_oHashMandatType As Hashtable)

        '******************************************************************************
        'Procedure:m_GetMandatValue
        '
        'Description: Get values of Mandat located in XMlDoc and compute associated HashTable
        '
        'Date : 15/12/05
        '******************************************************************************

        Try
            ' add values if any
            If p_oHashMandatValue.Count > 0 Then
                ' IDMANDAT and PAYEUR_LABEL are cleared so the previous mandate's id and payor
                ' label do not carry over. m_CtrlMandat fills them again.
                p_oHashMandatValue("IDMANDAT") = ""
                p_oHashMandatValue("PAYEUR_LABEL") = ""

                ' Each SetTagValue maps a table key to an XPath under //mandate_list/mandate. The
                ' key/ values locate an existing mandate in m_CtrlMandat, and the data/ values are
                ' what gets stored.
                SetTagValue(p_oHashMandatValue, "KEY/IDCREAN", "//mandate_list/mandate/key/idcreditor", p_objXmlDoc, True)
                SetTagValue(p_oHashMandatValue, "KEY/REFERENCE", "//mandate_list/mandate/key/reference", p_objXmlDoc, True)

                SetTagValue(p_oHashMandatValue, "REFERENCE", "//mandate_list/mandate/data/reference", p_objXmlDoc, True)
                SetTagValue(p_oHashMandatValue, "PAYE", "//mandate_list/mandate/data/payee_alias", p_objXmlDoc, True)
                SetTagValue(p_oHashMandatValue, "IDCREAN", "//mandate_list/mandate/data/idcreditor", p_objXmlDoc, True)
                SetTagValue(p_oHashMandatValue, "PAYEUR", "//mandate_list/mandate/data/payor_code", p_objXmlDoc, True)
                SetTagValue(p_oHashMandatValue, "DATE_SIGN", "//mandate_list/mandate/data/sign_date", p_objXmlDoc, True)
                SetTagValue(p_oHashMandatValue, "RECURRENCE", "//mandate_list/mandate/data/recurrence_type", p_objXmlDoc, True)
                SetTagValue(p_oHashMandatValue, "DATE_MIGR_FLAG", "//mandate_list/mandate/data/migrate", p_objXmlDoc, True)
                SetTagValue(p_oHashMandatValue, "DATE_MIGR", "//mandate_list/mandate/data/migration_date", p_objXmlDoc, True)
                SetTagValue(p_oHashMandatValue, "CNT_DESC", "//mandate_list/mandate/data/contract_description", p_objXmlDoc, True)
                SetTagValue(p_oHashMandatValue, "REFBEFMIGR", "//mandate_list/mandate/data/refmdt_beforemigration", p_objXmlDoc, True)
            Else ' add values, hashtable is empty
                ' Private value for all modes, created or modified

                'Meme chose pour le XML,et le fois par ordre d'apparition du tag 
                ' dans le fichier XML pour ordre du fichier = ordre hash => update car 1 seule update pour le hash 
                p_oHashMandatValue.Add("IDMANDAT", "")
                ' Each value key gets a type name (INTEGER, STRING or DATE) for FormatValue in
                ' m_ImpMandatInDatabase. Hashtable.Add throws on a duplicate key, which is why
                ' this branch runs only while the value table is empty.
                p_oHashMandatType.Add("IDMANDAT", "INTEGER")
                p_oHashMandatValue.Add("SOURCE", "1")
                p_oHashMandatType.Add("SOURCE", "INTEGER")

                SetTagValue(p_oHashMandatValue, "KEY/IDCREAN", "//mandate_list/mandate/key/idcreditor", p_objXmlDoc, True)
                p_oHashMandatType.Add("KEY/IDCREAN", "STRING")
                SetTagValue(p_oHashMandatValue, "KEY/REFERENCE", "//mandate_list/mandate/key/reference", p_objXmlDoc, True)
                p_oHashMandatType.Add("KEY/REFERENCE", "STRING")

                SetTagValue(p_oHashMandatValue, "REFERENCE", "//mandate_list/mandate/data/reference", p_objXmlDoc, True)
                p_oHashMandatType.Add("REFERENCE", "STRING")
                SetTagValue(p_oHashMandatValue, "PAYE", "//mandate_list/mandate/data/payee_alias", p_objXmlDoc, True)
                p_oHashMandatType.Add("PAYE", "STRING")
                SetTagValue(p_oHashMandatValue, "IDCREAN", "//mandate_list/mandate/data/idcreditor", p_objXmlDoc, True)
                p_oHashMandatType.Add("IDCREAN", "STRING")
                SetTagValue(p_oHashMandatValue, "PAYEUR", "//mandate_list/mandate/data/payor_code", p_objXmlDoc, True)
                p_oHashMandatType.Add("PAYEUR", "STRING")
                p_oHashMandatValue.Add("PAYEUR_LABEL", "")
                p_oHashMandatType.Add("PAYEUR_LABEL", "STRING")
                SetTagValue(p_oHashMandatValue, "DATE_SIGN", "//mandate_list/mandate/data/sign_date", p_objXmlDoc, True)
                p_oHashMandatType.Add("DATE_SIGN", "DATE")
                SetTagValue(p_oHashMandatValue, "RECURRENCE", "//mandate_list/mandate/data/recurrence_type", p_objXmlDoc, True)
                p_oHashMandatType.Add("RECURRENCE", "INTEGER")
                ' On this first pass the last four tags are read with False as the final
                ' SetTagValue argument; later passes use True for all tags.
                SetTagValue(p_oHashMandatValue, "DATE_MIGR_FLAG", "//mandate_list/mandate/data/migrate", p_objXmlDoc, False)
                p_oHashMandatType.Add("DATE_MIGR_FLAG", "INTEGER")
                SetTagValue(p_oHashMandatValue, "DATE_MIGR", "//mandate_list/mandate/data/migration_date", p_objXmlDoc, False)
                p_oHashMandatType.Add("DATE_MIGR", "DATE")
                SetTagValue(p_oHashMandatValue, "CNT_DESC", "//mandate_list/mandate/data/contract_description", p_objXmlDoc, False)
                p_oHashMandatType.Add("CNT_DESC", "STRING")
                SetTagValue(p_oHashMandatValue, "REFBEFMIGR", "//mandate_list/mandate/data/refmdt_beforemigration", p_objXmlDoc, False)
                p_oHashMandatType.Add("REFBEFMIGR", "STRING")
                ' New imports start at STATUS 1. STATUS is not among the keys m_CanGetValue
                ' allows, so an update never changes it.
                p_oHashMandatValue.Add("STATUS", "1")
                p_oHashMandatType.Add("STATUS", "INTEGER")
                p_oHashMandatValue.Add("VUNAME_LAST_ACTION", User_Name)
                p_oHashMandatType.Add("VUNAME_LAST_ACTION", "STRING")
                p_oHashMandatValue.Add("FULLVUNAME_LAST_ACTION", FullUser_Name)
                p_oHashMandatType.Add("FULLVUNAME_LAST_ACTION", "STRING")
                ' MOTIF_LAST_MODIF is left out of the INSERT and is not allowed in updates, so
                ' this marker value is never written by the import.
                p_oHashMandatValue.Add("MOTIF_LAST_MODIF", "$SYSTEM_UPDATE$")
                p_oHashMandatType.Add("MOTIF_LAST_MODIF", "STRING")

                'Creation Seulement
                p_oHashMandatValue.Add("DATE_TIME_CREA", "{fn now()}")
                ' "{fn now()}" is stored as text with the DATE type. FormatValue receives it that
                ' way when the INSERT is built.
                p_oHashMandatType.Add("DATE_TIME_CREA", "DATE")
                ' The creator names start empty. m_CtrlMandat fills them only for a new mandate.
                p_oHashMandatValue.Add("VUNAME_CREA", "")
                p_oHashMandatType.Add("VUNAME_CREA", "STRING")
                p_oHashMandatValue.Add("FULLVUNAME_CREA", "")
                p_oHashMandatType.Add("FULLVUNAME_CREA", "STRING")

                ' VPNAME is the entity, and m_ImpMandatInDatabase also uses it in the UPDATE's
                ' WHERE clause.
                p_oHashMandatValue.Add("VPNAME", Entity_Name)
                p_oHashMandatType.Add("VPNAME", "STRING")
            End If

        Catch e As Exception
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[15012]" & e.Message & "<!--" & e.StackTrace & "-->")
            Else
                RaiseComException("[15012]" & e.Message)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Runs the import checks in a fixed order and stops at the first failure. A failure writes one
    ''' reject line through m_MandatRptRej, which increments p_iNbOfRej, and returns False. On
    ''' success it sets p_iMode to 1 for a new mandate or 2 for one found by KEY/REFERENCE and
    ''' KEY/IDCREAN, and it fills PAYEUR_LABEL, IDMANDAT or the creator fields. It may also rewrite
    ''' DATE_MIGR_FLAG, DATE_MIGR and REFBEFMIGR. Database errors in its lookups become rejections,
    ''' not raised errors.
    ''' </summary>
    Private Function m_CtrlMandat(ByRef p_oHashMandatValue As Hashtable, ByRef p_hwdRptRejectFile As StreamWriter, ByVal p_intI As Integer, ByRef p_oCmd As Command, ByRef p_iMode As Integer, ByRef p_iNbOfRej As Integer, ByVal p_blnCheckIcsKey As Boolean, ByVal p_blnMigrate As Boolean) As Boolean
        '******************************************************************************
        'Procedure:m_CtrlMandant
        '
        'Description: Imported Mandate basic control 
        '
        'Date : 20/12/05
        '******************************************************************************
        Dim p_strSQL As New StringBuilder("", 256)
        Dim objTmpRs As ADODB.Recordset = Nothing
        Dim strValue As String
        m_CtrlMandat = False

        Try
            ' PAYE fields MUST be filled
            strValue = p_oHashMandatValue("PAYE").ToString()
            If String.IsNullOrEmpty(strValue) Then
                ' if not then mandate is rejected

                Call m_MandatRptRej(p_oHashMandatValue, p_hwdRptRejectFile, p_intI, "IDS_IMP_MANDAT_ERR1", "", p_iNbOfRej)
                Exit Function
            End If

            ' The payee must be an ENTITE whose TYPE_PARTENAIRE is not 1. A count of 0 rejects
            ' with IDS_IMP_MANDAT_ERR2.
            p_strSQL.Append(" select count(*) as NUMELMNT from ENTITE where ENTITE.TYPE_PARTENAIRE<>1 ")
            p_strSQL.Append(" AND ENTITE.VPNAME = '")
            p_strSQL.Append(strValue.Replace("'", "''"))
            p_strSQL.Append("'")

            ' A failing lookup rejects only this mandate, with IDS_ERREUR_DE_R and the provider
            ' message, so the import continues.
            Try
                p_oCmd.CommandText = p_strSQL.ToString
                objTmpRs = p_oCmd.Execute()
                p_strSQL.Remove(0, p_strSQL.Length)

            Catch e As Exception

                Call m_MandatRptRej(p_oHashMandatValue, p_hwdRptRejectFile, p_intI, "IDS_ERREUR_DE_R", e.Message, p_iNbOfRej)
                Call FreeDbContext(objTmpRs, Nothing, Nothing, 0)
                Exit Function

            End Try

            ' Early exits leave the recordset open. Exit Function inside Try still runs the
            ' Finally block, which passes objTmpRs to FreeDbContext.
            If CInt(objTmpRs.Fields("NUMELMNT").Value) = 0 Then
                ' if not then mandate is rejected
                Call m_MandatRptRej(p_oHashMandatValue, p_hwdRptRejectFile, p_intI, "IDS_IMP_MANDAT_ERR2", "", p_iNbOfRej)
                Exit Function
            End If

            objTmpRs.Close()
            objTmpRs = Nothing

            ' PAYEUR fields MUST ALSO be filled and CONTAIN a valid registered BENEF
            strValue = p_oHashMandatValue("PAYEUR").ToString()
            ' An empty payor code is rejected before any BENEF lookup is made.
            If String.IsNullOrEmpty(strValue) Then
                ' if not then mandate is rejected
                Call m_MandatRptRej(p_oHashMandatValue, p_hwdRptRejectFile, p_intI, "IDS_IMP_MANDAT_ERR3", "", p_iNbOfRej)
                Exit Function
            End If

            ' The payor must be a BENEF of the entity with a RIB, TYPE 2 or 3, and a bank country
            ' in the list from GetSEPAZoneSQLList.
            p_strSQL.Append("select BENEF_LABEL from BENEF where VPNAME='")
            p_strSQL.Append(Entity_Name)
            p_strSQL.Append("' AND BENEF.BENEF_NAME =N'")
            p_strSQL.Append(strValue.Replace("'", "''"))
            p_strSQL.Append("' and not BENEF_RIB Is Null and (TYPE=2 Or TYPE=3)")
            p_strSQL.Append(" AND BENEF.BENEF_BANK_COUNTRY IN (")
            p_strSQL.Append(GetSEPAZoneSQLList())
            p_strSQL.Append(")")

            Try
                p_oCmd.CommandText = p_strSQL.ToString
                objTmpRs = p_oCmd.Execute()
                p_strSQL.Remove(0, p_strSQL.Length)

            Catch e As Exception
                Call m_MandatRptRej(p_oHashMandatValue, p_hwdRptRejectFile, p_intI, "IDS_ERREUR_DE_R", e.Message, p_iNbOfRej)
                Call FreeDbContext(objTmpRs, Nothing, Nothing, 0)
                Exit Function
            End Try

            If objTmpRs.EOF Then
                ' if not then mandate is rejected
                Call m_MandatRptRej(p_oHashMandatValue, p_hwdRptRejectFile, p_intI, "IDS_IMP_MANDAT_ERR4", "", p_iNbOfRej)
                Exit Function
            End If

            ' The BENEF label is kept for the success report, which prints payor code and label
            ' together.
            p_oHashMandatValue("PAYEUR_LABEL") = objTmpRs.Fields("BENEF_LABEL").Value.ToString()

            objTmpRs.Close()
            objTmpRs = Nothing

            ' In a navigator import the payor must equal CurrentPayor exactly; otherwise the
            ' mandate is rejected with IDS_IMP_MANDAT_ERR16.
            If m_blnIsImpMandatFromBenef AndAlso String.Compare(m_strImpBenefCurPayor, strValue) <> 0 Then
                Call m_MandatRptRej(p_oHashMandatValue, p_hwdRptRejectFile, p_intI, "IDS_IMP_MANDAT_ERR16", "", p_iNbOfRej)
                Exit Function
            End If

            ' Mandat KEY,REFERENCE and IDCREAN fields must be filled and CONTAIN a valid BIC 
            ' with number and letters only
            ' KEY                       PAYS    COMMENTAIRE
            ' Key                       LU      On ne peut plus changer le payeur et/ou l'entreprise
            ' Key + Payeur             FR      on ne peut plus changer la banque du payeur et/ou l'entreprise
            ' aucune sin                BE      on ne peut plus rien changer

            strValue = p_oHashMandatValue("KEY/IDCREAN").ToString()
            If String.IsNullOrEmpty(strValue) Then
                ' if not then mandate is rejected
                Call m_MandatRptRej(p_oHashMandatValue, p_hwdRptRejectFile, p_intI, "IDS_IMP_MANDAT_ERR7", "(key)", p_iNbOfRej)
                Exit Function
            End If

            ' Creditor ids and references may have at most 35 characters. The first two characters
            ' of a creditor id must be a code GetCountryNameFromCountryCode knows, and a
            ' one-character id skips that test.
            If strValue.Length > 35 Then
                ' if not then mandate is rejected
                Call m_MandatRptRej(p_oHashMandatValue, p_hwdRptRejectFile, p_intI, "IDS_IMP_MANDAT_ERR5", "(key)", p_iNbOfRej)
                Exit Function
            End If

            If strValue.Length >= 2 Then
                If String.IsNullOrEmpty(GetCountryNameFromCountryCode(strValue.Substring(0, 2))) Then
                    ' if not then mandate is rejected
                    Call m_MandatRptRej(p_oHashMandatValue, p_hwdRptRejectFile, p_intI, "IDS_IMP_MANDAT_ERR6", "(key)", p_iNbOfRej)
                    Exit Function
                End If
            End If


            ' "KEY" REFERENCE
            strValue = p_oHashMandatValue("KEY/REFERENCE").ToString()
            If String.IsNullOrEmpty(strValue) Then
                ' if not then mandat is rejected
                Call m_MandatRptRej(p_oHashMandatValue, p_hwdRptRejectFile, p_intI, "IDS_IMP_MANDAT_ERR9", "(key)", p_iNbOfRej)
                Exit Function
            End If

            If strValue.Length > 35 Then
                ' if not then mandat is rejected
                Call m_MandatRptRej(p_oHashMandatValue, p_hwdRptRejectFile, p_intI, "IDS_IMP_MANDAT_ERR8", "(key)", p_iNbOfRej)
                Exit Function
            End If

            ' The same checks run on the data IDCREAN. The "(key)" detail passed for the key
            ' fields is what tells the two apart in the reject report.
            strValue = p_oHashMandatValue("IDCREAN").ToString()
            If String.IsNullOrEmpty(strValue) Then
                ' if not then mandat is rejected
                Call m_MandatRptRej(p_oHashMandatValue, p_hwdRptRejectFile, p_intI, "IDS_IMP_MANDAT_ERR7", "", p_iNbOfRej)
                Exit Function
            End If

            If strValue.Length > 35 Then
                ' if not then mandat is rejected
                Call m_MandatRptRej(p_oHashMandatValue, p_hwdRptRejectFile, p_intI, "IDS_IMP_MANDAT_ERR5", "", p_iNbOfRej)
                Exit Function
            End If

            If strValue.Length >= 2 Then
                If String.IsNullOrEmpty(GetCountryNameFromCountryCode(strValue.Substring(0, 2))) Then
                    ' if not then mandate is rejected
                    Call m_MandatRptRej(p_oHashMandatValue, p_hwdRptRejectFile, p_intI, "IDS_IMP_MANDAT_ERR6", "", p_iNbOfRej)
                    Exit Function
                End If
            End If

            ' With ICS control on, characters 3 and 4 of IDCREAN must equal GetIcsKey(IDCREAN). An
            ' id shorter than four characters makes Substring throw, which ends as error 15014.
            If p_blnCheckIcsKey AndAlso String.Compare(strValue.Substring(2, 2), GetIcsKey(strValue)) <> 0 Then
                Call m_MandatRptRej(p_oHashMandatValue, p_hwdRptRejectFile, p_intI, "IDS_ICS_KEY_CTRLERR", "", p_iNbOfRej)
                Exit Function
            End If

            strValue = p_oHashMandatValue("REFERENCE").ToString()
            If String.IsNullOrEmpty(strValue) Then
                ' reference champ must be filled
                Call m_MandatRptRej(p_oHashMandatValue, p_hwdRptRejectFile, p_intI, "IDS_IMP_MANDAT_ERR9", "", p_iNbOfRej)
                Exit Function
            End If

            If strValue.Length > 35 Then
                ' if not then mandate is rejected
                Call m_MandatRptRej(p_oHashMandatValue, p_hwdRptRejectFile, p_intI, "IDS_IMP_MANDAT_ERR8", "", p_iNbOfRej)
                Exit Function
            End If

            ' DATE_SIGN is required and must pass IsValidDate. m_CtrlMigrMandat later compares its
            ' text literally.
            strValue = p_oHashMandatValue("DATE_SIGN").ToString()
            If String.IsNullOrEmpty(strValue) Then
                ' if not then mandate is rejected
                Call m_MandatRptRej(p_oHashMandatValue, p_hwdRptRejectFile, p_intI, "IDS_IMP_MANDAT_ERR11", "", p_iNbOfRej)
                Exit Function
            End If

            'Check Date format
            If IsValidDate(strValue) = False Then
                ' if not then mandate is rejected
                Call m_MandatRptRej(p_oHashMandatValue, p_hwdRptRejectFile, p_intI, "IDS_IMP_MANDAT_ERR10", "", p_iNbOfRej)
                Exit Function
            End If

            ' MANDAT MIGRATION addition check    

            strValue = p_oHashMandatValue("DATE_MIGR_FLAG").ToString()

            ' Without a migrate tag, the flag is inferred. An IDCREAN starting with "FR" and a
            ' REFERENCE starting with "++" mean migration, with DATE_MIGR copied from DATE_SIGN.
            ' Otherwise a normal import gets 0, and a migration import (p_blnMigrate) is rejected
            ' with IDS_IMP_MDTE_ERR19.
            If String.IsNullOrEmpty(strValue) Then

                If String.Compare(p_oHashMandatValue("IDCREAN").ToString().Substring(0, 2), "FR") = 0 AndAlso p_oHashMandatValue("REFERENCE").ToString().Length >= 2 AndAlso String.Compare(p_oHashMandatValue("REFERENCE").ToString().Substring(0, 2), "++") = 0 Then
                    p_oHashMandatValue("DATE_MIGR_FLAG") = "1"
                    p_oHashMandatValue("DATE_MIGR") = p_oHashMandatValue("DATE_SIGN")
                ElseIf Not p_blnMigrate Then
                    p_oHashMandatValue("DATE_MIGR_FLAG") = "0"
                Else
                    ' First required field is mustfill
                    Call m_MandatRptRej(p_oHashMandatValue, p_hwdRptRejectFile, p_intI, "IDS_IMP_MDTE_ERR19", "", p_iNbOfRej)
                    Exit Function
                End If

            Else

                ' Tag values must be exactly NEW (flag 0) or MIGRATE (flag 1), case-sensitive;
                ' anything else is rejected with IDS_IMP_MDTE_ERR20. The word is replaced by the
                ' numeric string the database stores.
                Select Case strValue

                    Case "NEW"
                        p_oHashMandatValue("DATE_MIGR_FLAG") = "0"
                    Case "MIGRATE"
                        p_oHashMandatValue("DATE_MIGR_FLAG") = "1"
                    Case Else
                        Call m_MandatRptRej(p_oHashMandatValue, p_hwdRptRejectFile, p_intI, "IDS_IMP_MDTE_ERR20", "", p_iNbOfRej)
                        Exit Function

                End Select
            End If

            ' A migration import accepts only mandates whose flag ended as 1.
            If p_blnMigrate AndAlso String.Compare(p_oHashMandatValue("DATE_MIGR_FLAG").ToString(), "1") <> 0 Then
                Call m_MandatRptRej(p_oHashMandatValue, p_hwdRptRejectFile, p_intI, "IDS_MDT_NOT_MIGRMDTE", "", p_iNbOfRej)
                Exit Function
            End If

            ' If migration Check Migration date fmt
            If String.Compare(p_oHashMandatValue("DATE_MIGR_FLAG").ToString(), "1") = 0 Then

                ' When migrating, DATE_MIGR is required, must be exactly 10 characters and must
                ' pass IsValidDate, so single-digit days or months need a leading zero.
                strValue = p_oHashMandatValue("DATE_MIGR").ToString()
                If String.IsNullOrEmpty(strValue) Then
                    ' if not then mandate is rejected
                    Call m_MandatRptRej(p_oHashMandatValue, p_hwdRptRejectFile, p_intI, "IDS_IMP_MDTE_ERR21", "", p_iNbOfRej)
                    Exit Function
                End If
                ' if some kind of date Pattern is recognised 
                ' CALL IsValidDate(oHashMandatValue("DATE_MIGR")) ifso validate the date 
                If strValue.Length <> 10 OrElse IsValidDate(strValue) = False Then
                    ' if not then mandate is rejected
                    Call m_MandatRptRej(p_oHashMandatValue, p_hwdRptRejectFile, p_intI, "IDS_IMP_MDTE_ERR22", "", p_iNbOfRej)
                    Exit Function
                End If

            End If
            ' descriptif du contrat doit etre rempli si champ date migration annuel du montant=2
            ' un descriptif obligatoire pour belges,et luxembourgeois

            strValue = p_oHashMandatValue("CNT_DESC").ToString()

            ' The contract description may have at most 35 characters. It is mandatory only when
            ' IDCREAN starts with "LU".
            If Not String.IsNullOrEmpty(strValue) Then

                If strValue.Length > 35 Then
                    ' if not then mandate is rejected
                    Call m_MandatRptRej(p_oHashMandatValue, p_hwdRptRejectFile, p_intI, "IDS_IMP_MDTE_ERR24", "", p_iNbOfRej)
                    Exit Function
                End If

            Else

                If String.Compare(p_oHashMandatValue("IDCREAN").ToString().Substring(0, 2), "LU") = 0 Then

                    Call m_MandatRptRej(p_oHashMandatValue, p_hwdRptRejectFile, p_intI, "IDS_MDT_MIGR_ERR4", "", p_iNbOfRej)
                    Exit Function

                End If

            End If


            'Mise a jour du montant d'interval
            strValue = p_oHashMandatValue("RECURRENCE").ToString()
            If String.IsNullOrEmpty(strValue) Then
                ' if not then mandate is rejected
                Call m_MandatRptRej(p_oHashMandatValue, p_hwdRptRejectFile, p_intI, "IDS_IMP_MANDAT_ERR13", "", p_iNbOfRej)
                Exit Function
            End If

            ' RECURRENCE is accepted only as the string "0" or "1".
            If strValue <> "0" AndAlso strValue <> "1" Then
                ' if not then mandate is rejected
                Call m_MandatRptRej(p_oHashMandatValue, p_hwdRptRejectFile, p_intI, "IDS_IMP_MANDAT_ERR12", "", p_iNbOfRej)
                Exit Function
            End If

            'Mandat creation/modification check
            p_strSQL.Append("Select IDMANDAT,STATUS from MANDAT where REFERENCE = N'")
            ' The existing mandate is looked up in the entity by the trimmed, apostrophe-doubled
            ' key reference and key creditor id.
            p_strSQL.Append(p_oHashMandatValue("KEY/REFERENCE").ToString().Replace("'", "''").Trim)
            p_strSQL.Append("' and VPNAME = '")
            p_strSQL.Append(Entity_Name)
            p_strSQL.Append("' and IDCREAN = N'")
            p_strSQL.Append(p_oHashMandatValue("KEY/IDCREAN").ToString().Replace("'", "''").Trim)
            p_strSQL.Append("'")

            Try
                p_oCmd.CommandText = p_strSQL.ToString()
                p_strSQL.Remove(0, p_strSQL.Length)
                objTmpRs = p_oCmd.Execute()
            Catch e As Exception
                Call m_MandatRptRej(p_oHashMandatValue, p_hwdRptRejectFile, p_intI, "IDS_ERREUR_DE_R", e.Message, p_iNbOfRej)
                Call FreeDbContext(objTmpRs, Nothing, Nothing, 0)
                Exit Function
            End Try

            ' When found: mode 2 and IDMANDAT from the row. Only STATUS 0 may be modified; any
            ' other status is rejected with IDS_IMP_MANDAT_ERR14.
            If Not objTmpRs.EOF Then

                'Kind of mandat modification 
                'MODIFINI=1 : Modif OK
                'MODIFINI=2 : Modif forcee

                p_iMode = 2
                ' IDMANDAT comes from the database, so it is numeric when m_ImpMandatInDatabase
                ' places it unquoted in its SQL.
                p_oHashMandatValue("IDMANDAT") = objTmpRs.Fields("IDMANDAT").Value.ToString()

                If CInt(objTmpRs.Fields("STATUS").Value) <> 0 Then
                    Call m_MandatRptRej(p_oHashMandatValue, p_hwdRptRejectFile, p_intI, "IDS_IMP_MANDAT_ERR14", "", p_iNbOfRej)
                    Exit Function
                End If

            Else
                ' Not found: mode 1, the current user becomes the creator, and the data REFERENCE
                ' and IDCREAN are replaced by the key values, so a new mandate is stored under the
                ' key that was searched.
                p_iMode = 1
                p_oHashMandatValue("VUNAME_CREA") = User_Name
                p_oHashMandatValue("FULLVUNAME_CREA") = FullUser_Name
                p_oHashMandatValue("REFERENCE") = p_oHashMandatValue("KEY/REFERENCE")
                p_oHashMandatValue("IDCREAN") = p_oHashMandatValue("KEY/IDCREAN")

            End If

            objTmpRs.Close()
            objTmpRs = Nothing

            ' Migration mandates also go through m_CtrlMigrMandat, whose results 2 and 5 become
            ' IDS_MDT_MIGR_ERR2 and IDS_MDT_MIGR_ERR5; 0 passes. p_iMode is 1 or 2 at this point
            ' on every path.
            If String.Compare(p_oHashMandatValue("DATE_MIGR_FLAG").ToString(), "1") = 0 AndAlso (p_iMode = 1 OrElse p_iMode = 2) Then
                Select Case m_CtrlMigrMandat(p_oHashMandatValue)

                    Case 2
                        Call m_MandatRptRej(p_oHashMandatValue, p_hwdRptRejectFile, p_intI, "IDS_MDT_MIGR_ERR2", "", p_iNbOfRej)
                        Exit Function

                    Case 5
                        Call m_MandatRptRej(p_oHashMandatValue, p_hwdRptRejectFile, p_intI, "IDS_MDT_MIGR_ERR5", "", p_iNbOfRej)
                        Exit Function

                End Select
            End If

            m_CtrlMandat = True

        Catch e As Exception
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[15014]" & e.Message & "<!--" & e.StackTrace & "-->")
            Else
                RaiseComException("[15014]" & e.Message)
            End If
        Finally

            ' Hands any remaining recordset to FreeDbContext on every exit, including each early
            ' rejection.
            Call FreeDbContext(objTmpRs, Nothing, Nothing, 0)
            p_strSQL = Nothing
            strValue = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Writes one &lt;mandat&gt; line of the success report. m is the mode from m_CtrlMandat (1
    ''' new, 2 existing), r is the mandate's position in the input, and rbenef is the current rank.
    ''' A Nothing writer turns the call into a no-op.
    ''' </summary>
    Private Sub m_GenXmlRptMandatSuccess(ByRef p_hashMandatVal As Hashtable, ByRef p_hwdRptFile As StreamWriter, ByVal p_intI As Integer, Optional ByVal p_iMode As Integer = 0)
        '******************************************************************************
        'Procedure:m_GenXmlRptMandantSuccess
        '
        'Description: Generate xml showing successful mandates
        '
        'Date : 20/12/05
        '******************************************************************************

        Try
            ' The navigator import passes the caller's writer, so a caller without a success
            ' report can pass Nothing.
            If p_hwdRptFile Is Nothing Then
                Exit Sub
            End If

            'Created or modify
            p_hwdRptFile.WriteLine("<mandat m=" & Chr(34) & "{0}" & Chr(34) & " rbenef=" & Chr(34) & "{2}" & Chr(34) & "><item r=" & Chr(34) & "{1}" & Chr(34) & ">", p_iMode.ToString(), p_intI.ToString(), Me.m_iImpBenefCurRank)

            ' The class name alternates with the position: an even r gives clsRqLstLight and an
            ' odd r gives clsRqLst.
            If p_intI Mod 2 = 0 Then
                p_hwdRptFile.WriteLine("<class>clsRqLstLight</class>")
            Else
                p_hwdRptFile.WriteLine("<class>clsRqLst</class>")
            End If

            ' Values come from the table after m_CtrlMandat, so for new mandates REFERENCE and
            ' IDCREAN show the key values copied there.
            p_hwdRptFile.WriteLine("<m_ref><![CDATA[{0}]]></m_ref>", p_hashMandatVal("REFERENCE").ToString())
            p_hwdRptFile.WriteLine("<m_paye><![CDATA[{0}]]></m_paye>", p_hashMandatVal("PAYE").ToString())
            ' The payor is shown as code-label, the label being the one m_CtrlMandat read from
            ' BENEF.
            p_hwdRptFile.WriteLine("<m_payeur><![CDATA[{0}-{1}]]></m_payeur>", p_hashMandatVal("PAYEUR").ToString(), p_hashMandatVal("PAYEUR_LABEL").ToString())
            p_hwdRptFile.WriteLine("<m_id_crean><![CDATA[{0}]]></m_id_crean>", p_hashMandatVal("IDCREAN").ToString())
            p_hwdRptFile.WriteLine("<m_recur><![CDATA[{0}]]></m_recur>", p_hashMandatVal("RECURRENCE").ToString())
            p_hwdRptFile.WriteLine("</item></mandat>")

        Catch e As Exception
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[15018]" & e.Message & "<!--" & e.StackTrace & "-->")
            Else
                RaiseComException("[15018]" & e.Message)
            End If
        End Try
    End Sub


    ''' <summary>
    ''' Reject line built from the XML itself. The import loops use it when processing threw, since
    ''' the table may then hold partly updated values. Each of the three nodes must exist:
    ''' SelectSingleNode returns Nothing for a missing one, .Value then fails, and that surfaces as
    ''' 15017. The import loops catch it and log a warning.
    ''' </summary>
    Private Sub m_MandatRptRej(ByRef p_objXmlDoc As XPathNavigator, ByRef p_hwdRptRejectFile As StreamWriter, ByVal p_intI As Integer, ByVal p_strMotif As String, ByVal p_strErrDesc As String, ByRef p_iNbOfRej As Integer)
        '******************************************************************************
        'Procedure:m_MandantRptRej
        '
        'Description: Generate xml showing rejected mandates 
        '
        'Date : 20/12/05
        '******************************************************************************

        Try

            ' Placeholders: {0} the reason key, {1} the mandate position, {2} the current rank.
            p_hwdRptRejectFile.WriteLine("<mandat rbenef=" & Chr(34) & "{2}" & Chr(34) & "><item m=" & Chr(34) & "{0}" & Chr(34) & " r=" & Chr(34) & "{1}" & Chr(34) & ">", p_strMotif.ToString(), p_intI.ToString(), Me.m_iImpBenefCurRank)
            p_hwdRptRejectFile.WriteLine("<err><![CDATA[{0}]]></err>", p_strErrDesc.ToString())

            If p_intI Mod 2 = 0 Then
                p_hwdRptRejectFile.WriteLine("<class>clsRqLstLight</class>")
            Else
                p_hwdRptRejectFile.WriteLine("<class>clsRqLst</class>")
            End If

            p_hwdRptRejectFile.WriteLine("<m_ref><![CDATA[{0}]]></m_ref>", p_objXmlDoc.SelectSingleNode("//mandate_list/mandate/data/reference").Value)
            p_hwdRptRejectFile.WriteLine("<m_id_crean><![CDATA[{0}]]></m_id_crean>", p_objXmlDoc.SelectSingleNode("//mandate_list/mandate/data/idcreditor").Value)
            p_hwdRptRejectFile.WriteLine("<m_payeur><![CDATA[{0}]]></m_payeur>", p_objXmlDoc.SelectSingleNode("//mandate_list/mandate/data/payor_code").Value)

            p_hwdRptRejectFile.WriteLine("</item></mandat>")

            ' p_iNbOfRej is ByRef, so the caller's reject count grows by one for each line
            ' written.
            p_iNbOfRej = p_iNbOfRej + 1

        Catch e As Exception
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[15017]" & e.Message & "<!--" & e.StackTrace & "-->")
            Else
                RaiseComException("[15017]" & e.Message)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Reject line built from the value table, used by m_CtrlMandat. REFERENCE and IDCREAN are the
    ''' data values unless m_CtrlMandat had already replaced them with the key values.
    ''' </summary>
    Private Sub m_MandatRptRej(ByRef p_oHashMandatValue As Hashtable, ByRef p_hwdRptRejectFile As StreamWriter, ByVal p_intI As Integer, ByVal p_strMotif As String, ByVal p_strErrDesc As String, ByRef p_iNbOfRej As Integer)
        '******************************************************************************
        'Procedure:m_MandantRptRej
        '
        'Description: Generate xml showing rejected mandates 
        '
        'Date : 20/12/05
        '******************************************************************************

        Try

            p_hwdRptRejectFile.WriteLine("<mandat rbenef=" & Chr(34) & "{2}" & Chr(34) & "><item m=" & Chr(34) & "{0}" & Chr(34) & " r=" & Chr(34) & "{1}" & Chr(34) & ">", p_strMotif.ToString(), p_intI.ToString(), Me.m_iImpBenefCurRank)
            p_hwdRptRejectFile.WriteLine("<err><![CDATA[{0}]]></err>", p_strErrDesc.ToString())

            If p_intI Mod 2 = 0 Then
                p_hwdRptRejectFile.WriteLine("<class>clsRqLstLight</class>")
            Else
                p_hwdRptRejectFile.WriteLine("<class>clsRqLst</class>")
            End If

            ' The three values must be present in the table; m_GetMandatValue reads all three from
            ' the XML.
            p_hwdRptRejectFile.WriteLine("<m_ref><![CDATA[{0}]]></m_ref>", p_oHashMandatValue("REFERENCE").ToString())
            p_hwdRptRejectFile.WriteLine("<m_id_crean><![CDATA[{0}]]></m_id_crean>", p_oHashMandatValue("IDCREAN").ToString())
            p_hwdRptRejectFile.WriteLine("<m_payeur><![CDATA[{0}]]></m_payeur>", p_oHashMandatValue("PAYEUR").ToString())
            p_hwdRptRejectFile.WriteLine("</item></mandat>")

            p_iNbOfRej = p_iNbOfRej + 1

        Catch e As Exception
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[15015]" & e.Message & "<!--" & e.StackTrace & "-->")
            Else
                RaiseComException("[15015]" & e.Message)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Whitelist of table keys an import may write to an existing mandate. Mode 2 (no matching VIR
    ''' row) allows the reference, payee, creditor id, payor, signing and migration data,
    ''' description and old reference. Mode 4 (a VIR row found by m_ImpMandatInDatabase) allows only
    ''' REFERENCE and IDCREAN, the same columns ImplModMandat changes for MODIFINI 1. Any other mode
    ''' allows nothing.
    ''' </summary>
    Private Function m_CanGetValue(ByVal p_strKey As String, ByVal p_iMode As Integer) As Boolean
        '******************************************************************************
        'Procedure:m_CanGetValue
        '
        'Description: Check If Key can be used
        '
        'Date : 20/12/05
        '******************************************************************************

        m_CanGetValue = False

        ' Mode 1 never reaches here, because creation builds its column list without this test.
        If p_iMode = 2 Then

            Select Case p_strKey

                'IDCRE : ICS Information => Can be modify if all bank info. can change
                Case "REFERENCE", "PAYE", "IDCREAN", "PAYEUR", "DATE_SIGN", "DATE_MIGR_FLAG", "DATE_MIGR", "CNT_DESC", "REFBEFMIGR"

                    m_CanGetValue = True

            End Select

        ElseIf p_iMode = 4 Then
            Select Case p_strKey
                'IDCRE : ICS Information => Can be modify if all bank info. can change
                Case "REFERENCE", "IDCREAN"
                    m_CanGetValue = True

            End Select

        End If
    End Function

    ''' <summary>
    ''' Writes one checked mandate and increments p_iNbOfMod or p_iNbOfCrea. In mode 2 it repeats
    ''' the VIR query of ImplViewMandat, moves to mode 4 when a row exists, and builds an UPDATE
    ''' from the allowed non-empty keys. Otherwise it builds an INSERT from every key except the
    ''' internal ones. p_iMode is ByVal, so the switch to 4 is not seen by the caller, and the
    ''' success report still shows 2.
    ''' </summary>
    Private Function m_ImpMandatInDatabase(ByRef p_oHashMandatValue As Hashtable, ByRef p_hwdRptRejectFile As StreamWriter, ByVal p_intI As Integer, ByRef p_oCmd As Command, ByVal p_iMode As Integer, ByRef p_oHashMandatType As Hashtable, ByRef p_iNbOfCrea As Integer, ByRef p_iNbOfMod As Integer) As Boolean
        '******************************************************************************
        'Procedure:m_ImpMandatInDatabase
        '
        'Description: Insert or Update mandates into database
        '
        'Date : 20/12/05
        '******************************************************************************

        Dim p_strSQLField As New StringBuilder("", 2048)
        Dim p_strSQLValue As New StringBuilder("", 2048)
        Dim p_strValue As String = ""

        Dim objEnumKeys As System.Collections.IDictionaryEnumerator = Nothing
        Dim p_strSQL As New StringBuilder("", 4096)
        Dim objTmpRs As ADODB.Recordset = Nothing

        m_ImpMandatInDatabase = False

        Try

            If p_iMode = 2 Then  ' Modify Existing Mandate

                'We can not select into VIR table an indexed field with Text/Note type like IdMandat
                'THEN no indexing is done
                'WORK AROUND : Add "*" to WHERE's clause

                If Dsn_FiType = 1 Then
                    p_strSQL.Append("SELECT TOP 1 IDTRSVIR FROM VIR WHERE VIR.VIR_TYPE = 6 AND VIR.STATUS NOT IN (3,5,7,13,18) AND VIR.IDMANDAT = ")
                    ' IDMANDAT is the database value set by m_CtrlMandat, so it goes in unquoted.
                    p_strSQL.Append(p_oHashMandatValue("IDMANDAT").ToString())
                    p_strSQL.Append(" AND VIR.VPNAME = '")
                    p_strSQL.Append(Entity_Name)
                    p_strSQL.Append("'")
                Else
                    p_strSQL.Append("SELECT IDTRSVIR FROM VIR WHERE VIR.VIR_TYPE = 6 AND VIR.STATUS NOT IN (3,5,7,13,18) AND VIR.IDMANDAT = ")
                    p_strSQL.Append(p_oHashMandatValue("IDMANDAT").ToString())
                    p_strSQL.Append(" AND VIR.VPNAME = '")
                    p_strSQL.Append(Entity_Name)
                    p_strSQL.Append("' AND ROWNUM = 1")
                End If

                p_oCmd.CommandText = p_strSQL.ToString
                p_strSQL.Remove(0, p_strSQL.Length)
                objTmpRs = p_oCmd.Execute()

                ' A matching type-6 VIR row limits the update to REFERENCE and IDCREAN.
                If Not objTmpRs.EOF Then
                    'retype p_iMode to avoid errors
                    p_iMode = 4
                End If

                objTmpRs.Close()
                objTmpRs = Nothing

                'Transfert des valeurs du hash dans le SQL
                objEnumKeys = p_oHashMandatValue.GetEnumerator()

                ' Empty values are skipped in updates, so an import never clears a column.
                ' FormatValue converts each kept value using its type from the type table.
                While objEnumKeys.MoveNext()

                    If m_CanGetValue(objEnumKeys.Key.ToString, p_iMode) Then

                        p_strValue = objEnumKeys.Value.ToString()

                        If Not String.IsNullOrEmpty(p_strValue) Then
                            ' cast value IF not null
                            Call FormatValue(p_strValue, p_oHashMandatType(objEnumKeys.Key.ToString).ToString())

                            If p_strSQLField.Length = 0 Then
                                p_strSQLField.Append(objEnumKeys.Key.ToString)
                                p_strSQLField.Append("=")
                                p_strSQLField.Append(p_strValue)
                            Else
                                p_strSQLField.Append(",")
                                p_strSQLField.Append(objEnumKeys.Key.ToString)
                                p_strSQLField.Append("=")
                                p_strSQLField.Append(p_strValue)
                            End If
                        End If

                    End If

                End While

                ' The SET clause starts with ID_LAST_ACTION = 1, followed by the built list. The
                ' row is found by id and the table's VPNAME, which equals Entity_Name.
                p_strSQL.Append(" UPDATE MANDAT SET ID_LAST_ACTION = 1,")
                p_strSQL.Append(p_strSQLField.ToString)
                p_strSQL.Append(" WHERE IDMANDAT = ")
                p_strSQL.Append(p_oHashMandatValue("IDMANDAT").ToString())
                p_strSQL.Append(" AND VPNAME = '")
                p_strSQL.Append(p_oHashMandatValue("VPNAME").ToString())
                p_strSQL.Append("'")

                p_oCmd.CommandText = p_strSQL.ToString
                p_strSQL.Remove(0, p_strSQL.Length)
                p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

                p_iNbOfMod = p_iNbOfMod + 1

            Else ' Create Mandate
                'Transfert des valeurs du hash dans le SQL
                objEnumKeys = p_oHashMandatValue.GetEnumerator()

                ' Creation writes every key except IDMANDAT, PAYEUR_LABEL, the two KEY/ entries
                ' and MOTIF_LAST_MODIF. Empty values are formatted and written too, unlike in
                ' updates. Field names and values are added in the same pass, so both lists stay
                ' aligned even though Hashtable enumeration order is not insertion order.
                While objEnumKeys.MoveNext()
                    If (String.Compare(objEnumKeys.Key.ToString, "IDMANDAT") <> 0) AndAlso (String.Compare(objEnumKeys.Key.ToString, "PAYEUR_LABEL") <> 0) AndAlso (String.Compare(objEnumKeys.Key.ToString, "KEY/REFERENCE") <> 0) AndAlso (String.Compare(objEnumKeys.Key.ToString, "KEY/IDCREAN") <> 0) AndAlso (String.Compare(objEnumKeys.Key.ToString, "MOTIF_LAST_MODIF") <> 0) Then
                        'Can not get IDMANDAT

                        p_strValue = objEnumKeys.Value.ToString()

                        If p_strSQLField.Length = 0 Then
                            p_strSQLField.Append(objEnumKeys.Key.ToString)
                        Else
                            p_strSQLField.Append(",")
                            p_strSQLField.Append(objEnumKeys.Key.ToString)
                        End If


                        ' cast value 
                        Call FormatValue(p_strValue, p_oHashMandatType(objEnumKeys.Key.ToString).ToString())

                        If p_strSQLValue.Length = 0 Then
                            p_strSQLValue.Append(p_strValue.ToString())
                        Else
                            p_strSQLValue.Append(",")
                            p_strSQLValue.Append(p_strValue.ToString())
                        End If

                    End If

                End While

                p_strSQL.Append(" INSERT INTO MANDAT (")
                p_strSQL.Append(p_strSQLField.ToString)
                p_strSQL.Append(") VALUES (")
                p_strSQL.Append(p_strSQLValue)
                p_strSQL.Append(")")

                p_oCmd.CommandText = p_strSQL.ToString
                p_strSQL.Remove(0, p_strSQL.Length)
                p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

                ' Counters are ByRef, so totals accumulate in the caller across mandates.
                p_iNbOfCrea = p_iNbOfCrea + 1

            End If

            m_ImpMandatInDatabase = True

        Catch e As Exception
            ' Only the VIR recordset can be open here; the command belongs to the caller.
            Call FreeDbContext(objTmpRs, Nothing, Nothing, 0)

            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[15016]" & e.Message & "<!--" & e.StackTrace & "-->")
            Else
                RaiseComException("[15016]" & e.Message)
            End If
        Finally
            p_strSQLField = Nothing
            p_strSQLValue = Nothing
            p_strSQL = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Per-mandate pipeline: m_CtrlMandat decides whether the mandate may be written and sets
    ''' p_iMode; only after it passes does m_ImpMandatInDatabase write it. p_blnSuccess ends False
    ''' on rejection and True after a write. Transactions are left to the caller.
    ''' </summary>
    Private Sub m_RecordMandat(ByRef p_oCmd As ADODB.Command, ByRef p_hwdRptRejectFile As StreamWriter, ByRef p_blnSuccess As Boolean, ByVal p_intI As Integer, ByRef p_oHashMandatValue As Hashtable, ByRef p_oHashMandatType As Hashtable, ByRef p_iMode As Integer, ByRef p_iNbOfCrea As Integer, ByRef p_iNbOfRej As Integer, ByRef p_iNbOfMod As Integer, ByVal p_blnCheckIcsKey As Boolean, ByVal p_blnMigrate As Boolean)
        '******************************************************************************
        'Procedure:m_RecordMandant
        '
        'Description: Creator / Modifier control 
        '
        'Date : 20/12/05
        '******************************************************************************


        Try
            ' p_iMode is ByRef here, so the mode chosen by m_CtrlMandat reaches the caller for the
            ' success report.
            p_blnSuccess = m_CtrlMandat(p_oHashMandatValue, p_hwdRptRejectFile, p_intI, p_oCmd, p_iMode, p_iNbOfRej, p_blnCheckIcsKey, p_blnMigrate)

            If p_blnSuccess Then
                ' A False result means rejection, and m_CtrlMandat has already written the reject
                ' line in that case.
                p_blnSuccess = m_ImpMandatInDatabase(p_oHashMandatValue, p_hwdRptRejectFile, p_intI, p_oCmd, p_iMode, p_oHashMandatType, p_iNbOfCrea, p_iNbOfMod)
            End If

        Catch e As Exception
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[15013]" & e.Message & "<!--" & e.StackTrace & "-->")
            Else
                RaiseComException("[15013]" & e.Message)
            End If
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Imports every &lt;mandate&gt; of p_strXmlFile, writing accepted mandates to the success
    ''' report and rejected ones to the reject report, and returning creation, update and rejection
    ''' counts by reference. Each mandate is wrapped into its own small &lt;mandate_list&gt;
    ''' document, read into the shared tables, checked and written in its own transaction, so a
    ''' failing mandate leaves the others in place. Returns False once the whole file has been
    ''' processed.
    ''' </summary>
    Public Function ImplImportMandate(ByVal p_strRptRejectFile As String, ByVal p_strRptSuccessFile As String, ByRef p_iNbOfCrea As Integer, ByRef p_iNbOfMod As Integer, ByRef p_iNbOfRej As Integer, ByVal p_strXmlFile As String, ByVal p_iMigrate As Boolean) As Boolean
        '******************************************************************************
        'Procedure:ImplImportMandant
        '
        'Description: Implements import Mandate procedure
        '
        'Date : 20/12/05
        '******************************************************************************
        Dim p_hwdRptRejectFile As StreamWriter = Nothing
        Dim p_hwdRptSuccessFile As StreamWriter = Nothing
        Dim objStrBuilder As New StringBuilder("", 8192)
        Dim objFastXMLValue As Object = Nothing
        Dim m_XMLDoc As XPathNavigator = Nothing
        Dim iCtrlTrans, intI, intJ As Integer
        Dim p_oXmlFile As FastXmlFile = Nothing

        Dim objCxn As New ADODB.Connection
        Dim objCmd As New ADODB.Command
        Dim objRs As ADODB.Recordset = Nothing
        Dim blnSuccess As Boolean
        Dim p_oHashMandatValue As New Hashtable(50)
        Dim p_oHashMandatType As New Hashtable(50)

        Dim blnTransErr As Boolean = False
        Dim iTrans As Integer = 0
        Dim blnCtrlIcsKey As Boolean = False
        Dim objStreamXmlFile As MemoryStream = Nothing
        Dim objEncoding As New System.Text.UTF8Encoding

        ImplImportMandate = True

        Try

            'Init Global variables
            m_blnIsImpMandatFromBenef = False

            ' iCtrlTrans sets the transaction scope. With 0, as set here, each mandate commits or
            ' rolls back alone. The branches for 1 would run the whole file in one transaction,
            ' reset the counts and stop at the first failure.
            iCtrlTrans = 0 ' 1 = Action Globale, 0 = single mandate action

            ' Ouverture du rapport d'importation
            p_hwdRptRejectFile = File.CreateText(p_strRptRejectFile)
            p_hwdRptSuccessFile = File.CreateText(p_strRptSuccessFile)
            ' AutoFlush writes each report line as soon as it is produced, so the files hold every
            ' line written before any failure.
            p_hwdRptRejectFile.AutoFlush = True
            p_hwdRptSuccessFile.AutoFlush = True

            ' Entete commune du document xml 
            p_hwdRptRejectFile.WriteLine("<?xml version=" & Chr(34) & "1.0" & Chr(34) & " encoding=" & Chr(34) & "UTF-8" & Chr(34) & "?><root>")
            ' Both reports begin with an XML declaration and <root>. The matching </root> is
            ' written after the loop.
            p_hwdRptSuccessFile.WriteLine("<?xml version=" & Chr(34) & "1.0" & Chr(34) & " encoding=" & Chr(34) & "UTF-8" & Chr(34) & "?><root>")


            p_oXmlFile = New FastXmlFile
            p_oXmlFile.SetDoc(p_strXmlFile)
            ' FastXmlFile supplies the file's <mandate> fragments one at a time as text. The loop
            ' ends when the text is empty.
            objFastXMLValue = p_oXmlFile.FirstXMLValue("mandate")

            '-> Init Command
            Call InitCommand(objCmd, True)

            'Open database 
            '-------------
            objCxn.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            ' The reports and the XML source are opened before the database, so a missing input
            ' file fails without a connection being opened.
            objCxn.Open(Dsn_Fi)

            'Init Connection values
            Call InitConnection(objCxn)

            '-> Init Connection for Command
            objCmd.ActiveConnection = objCxn

            ' Access is checked once for the whole file.
            If Not IsMdtAccess(Entity_Name, objCmd, "PAYMDTE") Then
                Call RaiseComException("IDS_MDTE_ACCESS_ERROR")
            End If

            ' Only the global mode opens its transaction here; per-mandate transactions start
            ' inside the loop.
            If iCtrlTrans = 1 Then
                iTrans = objCxn.BeginTrans()
            End If


            ' ICS control is on only when the entity's CTRLKEY row with IDKEY 6 exists and has
            ' STATUS 1. It is read once per file.
            objCmd.CommandText = "SELECT STATUS FROM CTRLKEY WHERE VPNAME = '" & Entity_Name & "' AND IDKEY = 6"
            objRs = objCmd.Execute()

            If Not objRs.EOF Then
                If CInt(objRs.Fields("STATUS").Value) = 1 Then
                    blnCtrlIcsKey = True
                End If
            End If

            objRs.Close()
            objRs = Nothing


            ' Compteur de ligne de document
            intI = 1

            ' The ByRef counters are reset, so values passed in by the caller are discarded.
            p_iNbOfCrea = 0
            p_iNbOfMod = 0
            p_iNbOfRej = 0

            p_oXmlFile.XMLHeader().ToString()
            ' Traitement op par op
            While Not String.IsNullOrEmpty(objFastXMLValue.ToString()) ' Tant que contenu de la table
                ' In per-mandate mode each fragment gets its own transaction, which is always
                ' ended below by commit or rollback.
                If (iCtrlTrans <> 1) Then
                    iTrans = objCxn.BeginTrans()
                End If
                blnSuccess = False
                intJ = 0

                ' The fragment is wrapped in a declaration and a <mandate_list> root, so the XPath
                ' expressions of m_GetMandatValue, all starting with //mandate_list/mandate, find
                ' it.
                objStrBuilder.Append("<?xml version=""1.0"" encoding=""UTF-8""?>")
                objStrBuilder.Append("<mandate_list>")
                objStrBuilder.Append(objFastXMLValue.ToString())
                objStrBuilder.Append("</mandate_list>")

                ' The text is encoded to UTF-8 bytes, matching the declared encoding, before
                ' XPathDocument parses it.
                objStreamXmlFile = New MemoryStream(objEncoding.GetBytes(objStrBuilder.ToString()), True)
                Dim objXpthDoc As XPathDocument = New XPathDocument(objStreamXmlFile)
                m_XMLDoc = objXpthDoc.CreateNavigator()

                Try
                    ' The value and type tables are the same objects for every mandate; see
                    ' m_GetMandatValue for what is reset each time.
                    m_GetMandatValue(p_oHashMandatValue, m_XMLDoc, p_oHashMandatType)

                    ' intJ is reset to 0 for each mandate and receives the mode from m_CtrlMandat.
                    ' blnSuccess tells whether the mandate was written.
                    m_RecordMandat(objCmd, p_hwdRptRejectFile, blnSuccess, intI, p_oHashMandatValue, p_oHashMandatType, intJ, p_iNbOfCrea, p_iNbOfRej, p_iNbOfMod, blnCtrlIcsKey, p_iMigrate)

                    ' Success commits this mandate before its success line is written. A rejected
                    ' mandate has written nothing, so its rollback only ends the transaction.
                    If blnSuccess Then
                        If (iCtrlTrans <> 1) Then
                            objCxn.CommitTrans()
                        End If
                        Call m_GenXmlRptMandatSuccess(p_oHashMandatValue, p_hwdRptSuccessFile, intI, intJ)
                    Else
                        If (iCtrlTrans <> 1) Then
                            objCxn.RollbackTrans()
                        End If

                        ' In the global mode the first rejection zeroes the creation and update
                        ' counts, rolls back the whole file and leaves the loop; the rejection
                        ' count keeps its value.
                        If (iCtrlTrans = 1) Then
                            p_iNbOfCrea = 0
                            p_iNbOfMod = 0

                            objCxn.RollbackTrans()
                            blnTransErr = True
                            Exit While
                        End If
                    End If

                Catch errObj As Exception
                    ' When processing throws, the reject line is built from the XML, because the
                    ' table may mix this mandate and the previous one. If even that fails, the
                    ' original message goes to the event log as a warning and the loop continues.
                    Try
                        Call m_MandatRptRej(m_XMLDoc, p_hwdRptRejectFile, intI, "IDS_ERREUR_DE_R", errObj.Message, p_iNbOfRej)
                    Catch e As Exception
                        ' we do nothing when alteration is occured
                        WriteEventLog("PAYMENT", errObj.Message, EventLogEntryType.Warning)
                    End Try

                    If (iCtrlTrans <> 1) Then
                        objCxn.RollbackTrans()
                    End If

                    If (iCtrlTrans = 1) Then
                        p_iNbOfCrea = 0
                        p_iNbOfMod = 0

                        objCxn.RollbackTrans()
                        blnTransErr = True
                        Exit While
                    End If

                End Try

                ' Per-mandate objects are cleared before the next fragment. intI counts every
                ' fragment, rejected or not, so r in the reports is the position in the file.
                objStrBuilder.Remove(0, objStrBuilder.Length)
                objFastXMLValue = Nothing
                objStreamXmlFile.Dispose()
                objStreamXmlFile = Nothing
                m_XMLDoc = Nothing

                ' NextXMLValue supplies the next fragment; its text is tested by the While
                ' condition.
                objFastXMLValue = p_oXmlFile.NextXMLValue()
                intI = intI + 1

            End While

            ' Both roots are closed and the writers closed before the global-mode commit and the
            ' connection close.
            p_hwdRptSuccessFile.WriteLine("</root>")
            p_hwdRptRejectFile.WriteLine("</root>")
            p_hwdRptRejectFile.Close()
            p_hwdRptRejectFile.Dispose()
            p_hwdRptSuccessFile.Close()
            p_hwdRptSuccessFile.Dispose()

            ' The global commit happens only when no failure cleared the file's work.
            If iCtrlTrans = 1 AndAlso Not blnTransErr Then
                objCxn.CommitTrans()
            End If

            objCmd = Nothing
            objCxn.Close()
            objCxn = Nothing

            ' False marks a completed run, even when every mandate was rejected.
            ImplImportMandate = False

        Catch e As Exception
            Call FreeDbContext(objRs, objCmd, objCxn, iTrans)

            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[15011]" & e.Message & "<!--" & e.StackTrace & "-->")
            Else
                RaiseComException("[15011]" & e.Message)
            End If
        Finally
            ' The Finally block disposes the writers again so exits through the catch also release
            ' the files; disposing an already closed StreamWriter again has no effect.
            If Not p_hwdRptRejectFile Is Nothing Then
                p_hwdRptRejectFile.Dispose()
                p_hwdRptRejectFile = Nothing
            End If

            If Not p_hwdRptSuccessFile Is Nothing Then
                p_hwdRptSuccessFile.Dispose()
                p_hwdRptSuccessFile = Nothing
            End If

            p_oHashMandatValue = Nothing
            p_oHashMandatType = Nothing

            objFastXMLValue = Nothing
            objStrBuilder = Nothing
            p_oXmlFile = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Imports the &lt;mandate&gt; children of p_oXmlNode on the caller's command, with the
    ''' caller's report writers and transaction. m_blnIsImpMandatFromBenef is on, so every mandate
    ''' must carry the CurrentPayor code. Counts are kept locally and not returned, and migration
    ''' mode is always off. Returns False once every mandate has been handled.
    ''' </summary>
    Public Function ImplImportMandate(ByRef p_hwdRptRejectFile As StreamWriter, ByRef p_hwdRptSuccessFile As StreamWriter, ByRef p_oXmlNode As XPathNavigator, ByRef p_oCmd As ADODB.Command) As Boolean
        '******************************************************************************
        'Procedure:ImplImportMandant
        '
        'Description: Implements import Mandate procedure
        '
        'Date : 20/12/05
        '******************************************************************************

        Dim objStrBuilder As New StringBuilder("", 8192)
        Dim intI, intJ As Integer
        Dim blnSuccess As Boolean
        Dim p_oHashMandatValue As New Hashtable(50)
        Dim p_oHashMandatType As New Hashtable(50)

        Dim iNbOfCrea, iNbOfMod, iNbOfRej As Integer

        Dim objMandateList As XPathNodeIterator = Nothing
        Dim objXmlNode As XPathNavigator = Nothing
        Dim objStreamXmlFile As MemoryStream = Nothing
        Dim objEncoding As New System.Text.UTF8Encoding

        Dim objRs As ADODB.Recordset = Nothing
        Dim blnCtrlIcsKey As Boolean = False

        ImplImportMandate = True

        Try

            'Init Global variables
            m_blnIsImpMandatFromBenef = True

            ' Access is checked on the caller's command, because this overload opens no
            ' connection.
            If Not IsMdtAccess(Entity_Name, p_oCmd, "PAYMDTE") Then
                Call RaiseComException("IDS_MDTE_ACCESS_ERROR")
            End If

            ' Same ICS control lookup as the file overload, read once per call.
            p_oCmd.CommandText = "SELECT STATUS FROM CTRLKEY WHERE VPNAME = '" & Entity_Name & "' AND IDKEY = 6"
            objRs = p_oCmd.Execute()

            If Not objRs.EOF Then
                If CInt(objRs.Fields("STATUS").Value) = 1 Then
                    blnCtrlIcsKey = True
                End If
            End If

            objRs.Close()
            objRs = Nothing


            ' intI numbers the mandates from 1 within this call, for the r attribute.
            intI = 1

            iNbOfCrea = 0
            iNbOfMod = 0
            iNbOfRej = 0


            ' Select("mandate") takes the mandate children of the given node, relative to it.
            objMandateList = p_oXmlNode.Select("mandate")

            While objMandateList.MoveNext
                blnSuccess = False
                intJ = 0

                ' Each mandate's OuterXml is wrapped in <mandate_list>, so the XPath expressions
                ' used for the file import apply unchanged.
                objStrBuilder.Append("<mandate_list>")
                objStrBuilder.Append(objMandateList.Current.OuterXml)
                objStrBuilder.Append("</mandate_list>")

                objStreamXmlFile = New MemoryStream(objEncoding.GetBytes(objStrBuilder.ToString()), True)

                Dim objXpthDoc As XPathDocument = New XPathDocument(objStreamXmlFile)
                objXmlNode = objXpthDoc.CreateNavigator()

                Try
                    m_GetMandatValue(p_oHashMandatValue, objXmlNode, p_oHashMandatType)

                    m_RecordMandat(p_oCmd, p_hwdRptRejectFile, blnSuccess, intI, p_oHashMandatValue, p_oHashMandatType, intJ, iNbOfCrea, iNbOfRej, iNbOfMod, blnCtrlIcsKey, False)

                    ' Nothing is committed or rolled back here. A rejected mandate has written
                    ' nothing, and transaction control stays with the caller.
                    If (blnSuccess) Then
                        Call m_GenXmlRptMandatSuccess(p_oHashMandatValue, p_hwdRptSuccessFile, intI, intJ)
                    End If

                Catch errObj As Exception
                    Try
                        ' Same fallback as the file import: an XML-based reject line, or an
                        ' event-log warning if that fails.
                        Call m_MandatRptRej(objXmlNode, p_hwdRptRejectFile, intI, "IDS_ERREUR_DE_R", errObj.Message, iNbOfRej)
                    Catch e As Exception
                        ' we do nothing when alteration is occured
                        WriteEventLog("PAYMENT", errObj.Message, EventLogEntryType.Warning)
                    End Try
                End Try

                objStrBuilder.Remove(0, objStrBuilder.Length)
                objStreamXmlFile.Dispose()
                objStreamXmlFile = Nothing
                objXmlNode = Nothing

                intI = intI + 1
            End While

            ' False marks completion, whatever the number of rejections.
            ImplImportMandate = False

        Catch e As Exception
            Call FreeDbContext(objRs, Nothing, Nothing, 0)

            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[15019]" & e.Message & "<!--" & e.StackTrace & "-->")
            Else
                RaiseComException("[15019]" & e.Message)
            End If
        Finally
            'Clear object
            '-------------		
            p_oHashMandatValue = Nothing
            p_oHashMandatType = Nothing
            objStrBuilder = Nothing
            objMandateList = Nothing
        End Try
    End Function


    ''' <summary>
    ''' Bulk-replaces one value with another in IDCREAN, PAYE and/or PAYEUR over the selected
    ''' mandates with STATUS 0 or 3. Each pair applies only when both its initial and new value are
    ''' given, and only to rows still holding the initial value. When goAsyncMode returns True and
    ''' the call is not already asynchronous, it sets p_blnGoAsyncMode and returns without changing
    ''' anything. Otherwise it returns the optional report XML and the total affected-row count in
    ''' p_lngNbMandatMdf.
    ''' </summary>
    Public Function ImplMdfMasse(ByRef p_objValues As REQUESTDATA, ByRef p_blnGoAsyncMode As Boolean, ByRef p_lngNbMandatMdf As Long, ByVal p_blnAsyncMode As Boolean) As String
        '******************************************************************************
        'Procedure:ImplMdfMasse
        '
        'Description: Global modif of mandates
        '
        'Date : 23/12/05
        '******************************************************************************

        Dim p_strNbRef As String
        Dim p_strNbRefRmv As String
        Dim p_strNbRefAll As String
        Dim p_strNbRefRq As String
        Dim arrTagValue() As String = Nothing

        Dim intI, intPos As Integer
        Dim p_strInitIdCrean, p_strNewIdCrean As String
        Dim p_strInitPaye, p_strNewPaye As String
        Dim p_strInitPayeur, p_strNewPayeur As String

        Dim p_objCxn As New ADODB.Connection
        Dim p_objCmd As New ADODB.Command

        Dim p_strSqlUpdt As New StringBuilder("", 512)
        Dim p_strXml As New StringBuilder("", 4096)

        Dim p_strValue As New StringBuilder("", 3072)

        Dim objTmpRs As ADODB.Recordset = Nothing
        Dim TransId As Integer = 0
        Dim strWhere As New StringBuilder("", 512)

        Dim objNbModified As Object = Nothing
        Dim iNbIdCreanModified As Long = 0
        Dim iNbPayeModified As Long = 0
        Dim iNbPayeurModified As Long = 0

        Dim arrTemp As New Random

        ImplMdfMasse = ""

        Try

            ' The ByRef outputs are reset first, so an early exit reports zero rows and no async
            ' request.
            p_lngNbMandatMdf = 0
            p_blnGoAsyncMode = False

            p_strInitIdCrean = ""
            p_strNewIdCrean = ""

            p_strInitPaye = ""
            p_strNewPaye = ""

            p_strInitPayeur = ""
            p_strNewPayeur = ""

            ' NB_REF, NB_REF_RMV, NB_REF_ALL and NB_REF_RQ are required, because their values are
            ' read with ToString without a Nothing check.
            p_strNbRef = p_objValues.Item("NB_REF").ToString()
            p_strNbRefRmv = p_objValues.Item("NB_REF_RMV").ToString()
            p_strNbRefAll = p_objValues.Item("NB_REF_ALL").ToString().Trim()
            p_strNbRefRq = Base64ToTxt(p_objValues.Item("NB_REF_RQ").ToString())

            ' This is the only method here that calls InitCommand with False.
            Call InitCommand(p_objCmd, False)

            'Open database 
            '-------------
            p_objCxn.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            ' For database type 1, read-uncommitted applies to the transaction begun further down.
            ' Here it is set before Open.
            If Dsn_FiType = 1 Then
                p_objCxn.IsolationLevel = ADODB.IsolationLevelEnum.adXactReadUncommitted
            End If

            p_objCxn.Open(Dsn_Fi)

            'Init Connection values
            Call InitConnection(p_objCxn)

            '-> Init Connection for Command
            p_objCmd.ActiveConnection = p_objCxn

            ' Access is checked before the selection is examined.
            If Not IsMdtAccess(Entity_Name, p_objCmd, "PAYMDTE") Then
                Call RaiseComException("IDS_MDTE_ACCESS_ERROR")
            End If

            ' The three replacement pairs are optional; an empty pair is skipped entirely.
            If p_objValues.Item("initidcrean") IsNot Nothing Then
                p_strInitIdCrean = p_objValues.Item("initidcrean").ToString()
            End If

            If p_objValues.Item("newidcrean") IsNot Nothing Then
                p_strNewIdCrean = p_objValues.Item("newidcrean").ToString()
            End If

            If p_objValues.Item("INIT_PAYE") IsNot Nothing Then
                p_strInitPaye = p_objValues.Item("INIT_PAYE").ToString()
            End If

            If p_objValues.Item("NEW_PAYE") IsNot Nothing Then
                p_strNewPaye = p_objValues.Item("NEW_PAYE").ToString()
            End If

            If p_objValues.Item("INIT_PAYEUR") IsNot Nothing Then
                p_strInitPayeur = p_objValues.Item("INIT_PAYEUR").ToString()
            End If

            If p_objValues.Item("NEW_PAYEUR") IsNot Nothing Then
                p_strNewPayeur = p_objValues.Item("NEW_PAYEUR").ToString()
            End If

            ' new asyncMode 
            If goAsyncMode(p_strNbRefAll, p_strNbRefRq, p_strNbRefRmv, p_strNbRef, p_strValue, arrTagValue, p_objCmd, "MANDAT", "MANDAT.IDMANDAT", "", False) Then
                ' goAsyncMode fills p_strValue and arrTagValue by reference. Its True result only
                ' matters when p_blnAsyncMode is False.
                If Not p_blnAsyncMode Then
                    p_blnGoAsyncMode = True
                End If
            End If


            ' Only the synchronous path opens a transaction and changes data.
            If Not p_blnGoAsyncMode Then
                TransId = p_objCxn.BeginTrans()

                ' ALL mode: one UPDATE per pair over the decoded id query, minus the ids left in
                ' p_strValue. Each count comes from the RecordsAffected value returned by Execute.
                If (String.Compare(p_strNbRefAll, "ALL") = 0) Then
                    'FROM screen ALL selected
                    If Not String.IsNullOrEmpty(p_strNbRefRq) Then
                        ' Each pair filters on its own initial value, so a mandate changes only if
                        ' it still holds that value.
                        If Not String.IsNullOrEmpty(p_strInitIdCrean) AndAlso Not String.IsNullOrEmpty(p_strNewIdCrean) Then
                            strWhere.Append(" MANDAT.STATUS IN (0,3) ")
                            strWhere.Append("  and MANDAT.VPNAME = '")
                            strWhere.Append(Entity_Name)
                            strWhere.Append("' and MANDAT.IDMANDAT in (")
                            strWhere.Append(p_strNbRefRq)
                            strWhere.Append(") ")
                            strWhere.Append(" and MANDAT.IDCREAN = N'")
                            strWhere.Append(p_strInitIdCrean.Replace("'", "''"))
                            strWhere.Append("'")
                            If p_strValue.Length Then
                                strWhere.Append(" and MANDAT.IDMANDAT not in (")
                                strWhere.Append(p_strValue.ToString)
                                strWhere.Append(")")
                            End If

                            p_strSqlUpdt.Append("UPDATE MANDAT SET ID_LAST_ACTION = 2, IDCREAN = N'")
                            p_strSqlUpdt.Append(p_strNewIdCrean.Replace("'", "''"))
                            p_strSqlUpdt.Append("'")
                            p_strSqlUpdt.Append(" WHERE ")
                            p_strSqlUpdt.Append(strWhere)

                            p_objCmd.CommandText = p_strSqlUpdt.ToString()
                            ' The first argument of Command.Execute receives the number of
                            ' affected rows. CLng turns it into this pair's count.
                            p_objCmd.Execute(objNbModified)
                            p_strSqlUpdt.Remove(0, p_strSqlUpdt.Length)

                            ' In ALL mode each pair runs once, so its count is assigned directly.
                            iNbIdCreanModified = CLng(objNbModified)

                            strWhere.Remove(0, strWhere.Length)

                        End If

                        If Not String.IsNullOrEmpty(p_strInitPaye) AndAlso Not String.IsNullOrEmpty(p_strNewPaye) Then
                            strWhere.Append(" MANDAT.STATUS IN (0,3) ")
                            strWhere.Append("  and MANDAT.VPNAME = '")
                            strWhere.Append(Entity_Name)
                            strWhere.Append("' and MANDAT.IDMANDAT in (")
                            strWhere.Append(p_strNbRefRq)
                            strWhere.Append(") ")
                            strWhere.Append(" and MANDAT.PAYE = N'")
                            strWhere.Append(p_strInitPaye.Replace("'", "''"))
                            strWhere.Append("'")
                            If p_strValue.Length Then
                                strWhere.Append(" and MANDAT.IDMANDAT not in (")
                                strWhere.Append(p_strValue.ToString)
                                strWhere.Append(")")
                            End If

                            p_strSqlUpdt.Append("UPDATE MANDAT SET ID_LAST_ACTION = 2, PAYE = N'")
                            p_strSqlUpdt.Append(p_strNewPaye.Replace("'", "''"))
                            p_strSqlUpdt.Append("'")
                            p_strSqlUpdt.Append(" WHERE ")
                            p_strSqlUpdt.Append(strWhere)

                            p_objCmd.CommandText = p_strSqlUpdt.ToString()
                            p_objCmd.Execute(objNbModified)
                            p_strSqlUpdt.Remove(0, p_strSqlUpdt.Length)

                            iNbPayeModified = CLng(objNbModified)

                            strWhere.Remove(0, strWhere.Length)

                        End If

                        If Not String.IsNullOrEmpty(p_strInitPayeur) AndAlso Not String.IsNullOrEmpty(p_strNewPayeur) Then
                            strWhere.Append(" MANDAT.STATUS IN (0,3) ")
                            strWhere.Append("  and MANDAT.VPNAME = '")
                            strWhere.Append(Entity_Name)
                            strWhere.Append("' and MANDAT.IDMANDAT in (")
                            strWhere.Append(p_strNbRefRq)
                            strWhere.Append(") ")
                            strWhere.Append(" and MANDAT.PAYEUR = N'")
                            strWhere.Append(p_strInitPayeur.Replace("'", "''"))
                            strWhere.Append("'")
                            If p_strValue.Length Then
                                strWhere.Append(" and MANDAT.IDMANDAT not in (")
                                strWhere.Append(p_strValue.ToString)
                                strWhere.Append(")")
                            End If

                            p_strSqlUpdt.Append("UPDATE MANDAT SET ID_LAST_ACTION = 2, PAYEUR = N'")
                            p_strSqlUpdt.Append(p_strNewPayeur.Replace("'", "''"))
                            p_strSqlUpdt.Append("'")
                            p_strSqlUpdt.Append(" WHERE ")
                            p_strSqlUpdt.Append(strWhere)

                            p_objCmd.CommandText = p_strSqlUpdt.ToString()
                            p_objCmd.Execute(objNbModified)
                            p_strSqlUpdt.Remove(0, p_strSqlUpdt.Length)

                            iNbPayeurModified = CLng(objNbModified)

                            strWhere.Remove(0, strWhere.Length)

                        End If

                        ' The report is built only when Gen_Rpt is set and at least one row
                        ' changed. It lists every selected mandate still in STATUS 0 or 3, not
                        ' only the changed ones.
                        If ((iNbIdCreanModified <> 0) OrElse (iNbPayeModified <> 0) OrElse (iNbPayeurModified <> 0)) Then
                            If (Gen_Rpt = True) Then
                                p_strSqlUpdt.Append(" SELECT MANDAT.IDMANDAT,MANDAT.REFERENCE,ENTITE.NOM,MANDAT.IDCREAN,BENEF.BENEF_NAME,BENEF.BENEF_LABEL FROM MANDAT ")
                                p_strSqlUpdt.Append(" LEFT OUTER JOIN ENTITE ON MANDAT.PAYE = ENTITE.VPNAME")
                                p_strSqlUpdt.Append(" LEFT OUTER JOIN BENEF ON BENEF.BENEF_NAME = MANDAT.PAYEUR AND BENEF.VPNAME = MANDAT.VPNAME")
                                p_strSqlUpdt.Append(" WHERE MANDAT.STATUS IN (0,3) and MANDAT.VPNAME = '")
                                p_strSqlUpdt.Append(Entity_Name)
                                p_strSqlUpdt.Append("' and MANDAT.IDMANDAT in (")
                                p_strSqlUpdt.Append(p_strNbRefRq)
                                p_strSqlUpdt.Append(") ")
                                If p_strValue.Length Then
                                    p_strSqlUpdt.Append(" and MANDAT.IDMANDAT not in (")
                                    p_strSqlUpdt.Append(p_strValue.ToString)
                                    p_strSqlUpdt.Append(")")
                                End If
                                ' m_GenRptMdf appends one <mdf> block to p_strXml for this query.
                                Call m_GenRptMdf(p_strSqlUpdt.ToString(), p_objCmd, p_strXml)
                            End If
                        End If
                    End If
                Else

                    ' Explicit selection: ids are gathered from the tags as in
                    ' ImplChgStatusMandat. Each batch of over 2500 characters, or the last batch,
                    ' runs all three updates.
                    For intI = 1 To arrTagValue.GetLength(0) - 1

                        ' get mandat id from list and check if the group of nbrefs is < 500 
                        ' else update
                        intPos = arrTagValue(intI).IndexOf("="c)
                        If p_strValue.Length = 0 Then
                            p_strValue.Append(arrTagValue(intI).Substring(intPos + 1, arrTagValue(intI).Length - 1 - intPos))
                        Else
                            p_strValue.Append(",")
                            p_strValue.Append(arrTagValue(intI).Substring(intPos + 1, arrTagValue(intI).Length - 1 - intPos))
                        End If

                        ' The totals add up over batches. For example, if the batches change
                        ' IDCREAN on 4 rows and PAYEUR on 2, p_lngNbMandatMdf ends at 6, and a
                        ' mandate touched by two updates counts twice.
                        If p_strValue.Length > 2500 OrElse intI = arrTagValue.GetLength(0) - 1 Then

                            If Not String.IsNullOrEmpty(p_strInitIdCrean) AndAlso Not String.IsNullOrEmpty(p_strNewIdCrean) Then

                                strWhere.Append(" MANDAT.STATUS IN (0,3) ")
                                strWhere.Append(" and MANDAT.VPNAME = '")
                                strWhere.Append(Entity_Name)
                                strWhere.Append("' and MANDAT.IDMANDAT in (")
                                strWhere.Append(p_strValue.ToString())
                                strWhere.Append(") ")
                                strWhere.Append(" and MANDAT.IDCREAN = N'")
                                strWhere.Append(p_strInitIdCrean.Replace("'", "''"))
                                strWhere.Append("'")

                                p_strSqlUpdt.Append("UPDATE MANDAT SET ID_LAST_ACTION = 2, IDCREAN = N'")
                                p_strSqlUpdt.Append(p_strNewIdCrean.Replace("'", "''"))
                                p_strSqlUpdt.Append("'")
                                p_strSqlUpdt.Append(" WHERE ")
                                p_strSqlUpdt.Append(strWhere)

                                p_objCmd.CommandText = p_strSqlUpdt.ToString()
                                p_objCmd.Execute(objNbModified)
                                p_strSqlUpdt.Remove(0, p_strSqlUpdt.Length)

                                ' Batch counts are added to the running totals, unlike the single
                                ' assignment in ALL mode.
                                iNbIdCreanModified = iNbIdCreanModified + CLng(objNbModified)

                                strWhere.Remove(0, strWhere.Length)
                            End If

                            If Not String.IsNullOrEmpty(p_strInitPaye) AndAlso Not String.IsNullOrEmpty(p_strNewPaye) Then
                                strWhere.Append(" MANDAT.STATUS IN (0,3) ")
                                strWhere.Append(" and MANDAT.VPNAME = '")
                                strWhere.Append(Entity_Name)
                                strWhere.Append("' and MANDAT.IDMANDAT in (")
                                strWhere.Append(p_strValue.ToString())
                                strWhere.Append(") ")
                                strWhere.Append(" and MANDAT.PAYE = N'")
                                strWhere.Append(p_strInitPaye.Replace("'", "''"))
                                strWhere.Append("'")

                                p_strSqlUpdt.Append("UPDATE MANDAT SET ID_LAST_ACTION = 2, PAYE = N'")
                                p_strSqlUpdt.Append(p_strNewPaye.Replace("'", "''"))
                                p_strSqlUpdt.Append("'")
                                p_strSqlUpdt.Append(" WHERE ")
                                p_strSqlUpdt.Append(strWhere)

                                p_objCmd.CommandText = p_strSqlUpdt.ToString()
                                p_objCmd.Execute(objNbModified)
                                p_strSqlUpdt.Remove(0, p_strSqlUpdt.Length)

                                iNbPayeModified = iNbPayeModified + CLng(objNbModified)

                                strWhere.Remove(0, strWhere.Length)
                            End If

                            If Not String.IsNullOrEmpty(p_strInitPayeur) AndAlso Not String.IsNullOrEmpty(p_strNewPayeur) Then
                                strWhere.Append(" MANDAT.STATUS IN (0,3) ")
                                strWhere.Append(" and MANDAT.VPNAME = '")
                                strWhere.Append(Entity_Name)
                                strWhere.Append("' and MANDAT.IDMANDAT in (")
                                strWhere.Append(p_strValue.ToString())
                                strWhere.Append(") ")
                                strWhere.Append(" and MANDAT.PAYEUR = N'")
                                strWhere.Append(p_strInitPayeur.Replace("'", "''"))
                                strWhere.Append("'")

                                p_strSqlUpdt.Append("UPDATE MANDAT SET ID_LAST_ACTION = 2, PAYEUR = N'")
                                p_strSqlUpdt.Append(p_strNewPayeur.Replace("'", "''"))
                                p_strSqlUpdt.Append("'")
                                p_strSqlUpdt.Append(" WHERE ")
                                p_strSqlUpdt.Append(strWhere)

                                p_objCmd.CommandText = p_strSqlUpdt.ToString()
                                p_objCmd.Execute(objNbModified)
                                p_strSqlUpdt.Remove(0, p_strSqlUpdt.Length)

                                iNbPayeurModified = iNbPayeurModified + CLng(objNbModified)

                                strWhere.Remove(0, strWhere.Length)
                            End If

                            ' The totals are cumulative, so once any batch has changed a row,
                            ' every later batch also appends an <mdf> block for its ids.
                            If ((iNbIdCreanModified <> 0) OrElse (iNbPayeModified <> 0) OrElse (iNbPayeurModified <> 0)) Then
                                If (Gen_Rpt = True) Then

                                    p_strSqlUpdt.Append(" SELECT MANDAT.IDMANDAT,MANDAT.REFERENCE,ENTITE.NOM,MANDAT.IDCREAN,BENEF.BENEF_NAME,BENEF.BENEF_LABEL FROM MANDAT ")
                                    p_strSqlUpdt.Append(" LEFT OUTER JOIN ENTITE ON MANDAT.PAYE = ENTITE.VPNAME")
                                    p_strSqlUpdt.Append(" LEFT OUTER JOIN BENEF ON BENEF.BENEF_NAME = MANDAT.PAYEUR AND BENEF.VPNAME = MANDAT.VPNAME")
                                    p_strSqlUpdt.Append(" WHERE MANDAT.STATUS IN (0,3) AND MANDAT.VPNAME = '")
                                    p_strSqlUpdt.Append(Entity_Name)
                                    p_strSqlUpdt.Append("' and MANDAT.IDMANDAT in (")
                                    p_strSqlUpdt.Append(p_strValue.ToString)
                                    p_strSqlUpdt.Append(") ")

                                    Call m_GenRptMdf(p_strSqlUpdt.ToString(), p_objCmd, p_strXml)

                                    p_strSqlUpdt.Remove(0, p_strSqlUpdt.Length)

                                End If

                            End If

                            ' The id list is emptied so the next batch starts fresh.
                            p_strValue.Remove(0, p_strValue.Length)
                        End If

                    Next

                End If

                ' The invariant format provider keeps '/' and ':' as separators whatever the
                ' thread culture; the order is month-first for locale 1033.
                If Gen_Rpt Then

                    p_strXml.Append("<date>")
                    If GetThreadLocale() = 1033 Then
                        p_strXml.Append(DateTime.Now.ToString("MM/dd/yyyy HH:mm:ss", System.Globalization.DateTimeFormatInfo.InvariantInfo))
                    Else
                        p_strXml.Append(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.DateTimeFormatInfo.InvariantInfo))
                    End If
                    p_strXml.Append("</date>")

                    p_strXml.Append("<nidcrean>")
                    p_strXml.Append(iNbIdCreanModified.ToString)
                    p_strXml.Append("</nidcrean>")
                    p_strXml.Append("<npaye>")
                    p_strXml.Append(iNbPayeModified.ToString)
                    p_strXml.Append("</npaye>")
                    p_strXml.Append("<npayeur>")
                    p_strXml.Append(iNbPayeurModified.ToString)
                    p_strXml.Append("</npayeur>")

                End If

                p_objCxn.CommitTrans()

                ' The total is set only after the commit, so an early async return leaves it at 0.
                p_lngNbMandatMdf = iNbIdCreanModified + iNbPayeModified + iNbPayeurModified
            End If

            p_objCmd = Nothing
            p_objCxn.Close()
            p_objCxn = Nothing

            ' The async path returns an empty string, since nothing was appended.
            ImplMdfMasse = p_strXml.ToString()

        Catch e As Exception
            Call FreeDbContext(objTmpRs, p_objCmd, p_objCxn, TransId)

            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[15020]" & e.Message & "<!--" & e.StackTrace & "-->")
            Else
                RaiseComException("[15020]" & e.Message)
            End If
        Finally
            'Clear objects
            '--------------
            p_strValue = Nothing
            p_strSqlUpdt = Nothing
            p_strXml = Nothing
            strWhere = Nothing

            p_strInitIdCrean = Nothing
            p_strNewIdCrean = Nothing

            p_strInitPaye = Nothing
            p_strNewPaye = Nothing

            p_strInitPayeur = Nothing
            p_strNewPayeur = Nothing

            p_strNbRef = Nothing
            p_strNbRefRmv = Nothing
            p_strNbRefAll = Nothing
            p_strNbRefRq = Nothing

        End Try
    End Function

    ''' <summary>
    ''' Runs the given SELECT on the caller's command and appends one &lt;mdf&gt; block, with an
    ''' &lt;item&gt; for each row holding id, reference, payee name, creditor id, and payor code and
    ''' label. An empty result still yields &lt;mdf&gt;&lt;/mdf&gt;. The SELECT must return these
    ''' six columns in this order.
    ''' </summary>
    Private Sub m_GenRptMdf(ByVal p_strSQL As String, ByRef p_oCmd As ADODB.Command, ByRef p_strXml As StringBuilder)
        '******************************************************************************
        'Procedure:m_GenRptMdf
        '
        'Description: Generate Xml report for global Modification
        '
        'Date : 27/04/06
        '******************************************************************************
        ' local variables
        Dim objTmpRs As ADODB.Recordset = Nothing
        Dim strValue As New StringBuilder("", 1024)
        Dim vntData As System.Array
        Dim intI As Integer

        Try
            p_oCmd.CommandText = p_strSQL
            ' Runs on the command of ImplMdfMasse and therefore inside its transaction, so the
            ' rows read include the changes just made.
            objTmpRs = p_oCmd.Execute()

            p_strXml.Append("<mdf>")
            ' The opening tag is written before the row test, so the block is balanced either way.
            If Not objTmpRs.EOF Then

                'Extract data from rs
                vntData = objTmpRs.GetRows()
                objTmpRs.Close()
                objTmpRs = Nothing

                For intI = 0 To vntData.GetLength(1) - 1

                    p_strXml.Append("<item>")

                    p_strXml.Append("<id>")
                    p_strXml.Append(vntData.GetValue(0, intI).ToString())
                    p_strXml.Append("</id>")

                    p_strXml.Append("<ref><![CDATA[")
                    ' Append(Object) calls ToString, so a DBNull reference becomes an empty
                    ' string.
                    p_strXml.Append(vntData.GetValue(1, intI))
                    p_strXml.Append("]]></ref>")

                    p_strXml.Append("<paye><![CDATA[")
                    p_strXml.Append(vntData.GetValue(2, intI).ToString())
                    p_strXml.Append("]]></paye>")

                    p_strXml.Append("<idcrean><![CDATA[")
                    p_strXml.Append(vntData.GetValue(3, intI).ToString())
                    p_strXml.Append("]]></idcrean>")

                    p_strXml.Append("<payeur><![CDATA[")
                    p_strXml.Append(vntData.GetValue(4, intI).ToString())
                    ' When no BENEF row matches, the payor text is just " - ".
                    p_strXml.Append(" - ")
                    p_strXml.Append(vntData.GetValue(5, intI).ToString())
                    p_strXml.Append("]]></payeur>")

                    p_strXml.Append("</item>")

                Next

            End If
            p_strXml.Append("</mdf>")

            objTmpRs = Nothing

        Catch e As Exception
            Call FreeDbContext(objTmpRs, Nothing, Nothing, 0)
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[15021]" & e.Message & "<!--" & e.StackTrace & "-->")
            Else
                RaiseComException("[15021]" & e.Message)
            End If
        End Try
    End Sub


    ''' <summary>
    ''' Lists the type-6 VIR transactions of one mandate with their category label, newest IDTRSVIR
    ''' first. Paging works as in ImplHstMandats, skipping rows with Move over the full result. An
    ''' empty result writes the pagination only, with no &lt;list&gt; element.
    ''' </summary>
    Public Function ImplListTrn(ByVal p_strCurrentPage As String, ByVal p_strPageSize As String, ByVal p_strIdMdte As String) As String
        '******************************************************************************
        'Procedure:ImplListTrn
        '
        'Description: Get list of VIR for a mandat
        '
        'Date : 31/05/06
        '******************************************************************************

        Dim p_strXml As New StringBuilder("", 4096)
        Dim strSQLWhere As New StringBuilder("", 1024)
        Dim strSQL As New StringBuilder("", 1024)
        Dim objCxn As New ADODB.Connection
        Dim objCmd As New ADODB.Command
        Dim objRs As ADODB.Recordset = Nothing
        Dim vntData As System.Array = Nothing
        Dim intI As Integer

        ImplListTrn = ""

        Try
            '-> Init Command
            Call InitCommand(objCmd, True)

            'Open database 
            '-------------
            objCxn.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            objCxn.Open(Dsn_Fi)

            'Init Connection values
            Call InitConnection(objCxn)

            '-> Init Connection for Command
            objCmd.ActiveConnection = objCxn

            If Not IsMdtAccess(Entity_Name, objCmd, "PAYMDTE") Then
                Call RaiseComException("IDS_MDTE_ACCESS_ERROR")
            End If

            ' CLng validates and normalises the mandate id before it is placed in both queries.
            p_strIdMdte = CLng(p_strIdMdte).ToString()
            strSQLWhere.Append("SELECT COUNT(*) AS NUMELMNT FROM VIR,CAT_TRANS_PAY WHERE CAT_TRANS_PAY.IDCAT = VIR.IDCAT AND VIR.VIR_TYPE = 6 AND VIR.IDMANDAT = ")
            strSQLWhere.Append(p_strIdMdte)
            strSQLWhere.Append(" AND VIR.VPNAME = '")
            strSQLWhere.Append(Entity_Name)
            strSQLWhere.Append("'")

            strSQL.Append("SELECT VIR.IDTRSVIR,CAT_TRANS_PAY.LIBELLE,VIR.BANKEMET,VIR.BENEF_NAME,VIR.OP_DATE,VIR.REFERENCE,VIR.AMOUNT,VIR.CURRENCY_AMOUNT,VIR.STATUS FROM VIR,CAT_TRANS_PAY WHERE CAT_TRANS_PAY.IDCAT = VIR.IDCAT AND VIR.VIR_TYPE = 6 AND VIR.IDMANDAT = ")
            strSQL.Append(p_strIdMdte)
            strSQL.Append(" AND VIR.VPNAME = '")
            strSQL.Append(Entity_Name)
            strSQL.Append("' ORDER BY VIR.IDTRSVIR DESC")

            ' The count and page queries share the same FROM and WHERE, so the page count matches
            ' the listed rows.
            p_strXml.Append(GetPagination(p_strCurrentPage, p_strPageSize, strSQLWhere.ToString, objCmd, ""))

            objCmd.CommandText = strSQL.ToString
            strSQL.Remove(0, strSQL.Length)
            objRs = objCmd.Execute()

            If Not objRs.EOF Then

                If Not String.IsNullOrEmpty(p_strCurrentPage) Then
                    ' Page n of size s skips (n - 1) × s rows before GetRows reads up to s rows;
                    ' for example page 2 of size 10 skips 10.
                    objRs.Move((CInt(p_strCurrentPage) - 1) * CInt(p_strPageSize), Type.Missing)
                    vntData = objRs.GetRows(CInt(p_strPageSize), Type.Missing, Type.Missing)
                Else
                    vntData = objRs.GetRows(CInt(p_strPageSize), Type.Missing, Type.Missing)
                End If

                objRs.Close()
                objRs = Nothing

                p_strXml.Append("<list>")

                For intI = 0 To vntData.GetLength(1) - 1
                    p_strXml.Append("<item>")
                    p_strXml.Append("<num>")
                    p_strXml.Append(vntData.GetValue(0, intI))
                    p_strXml.Append("</num>")
                    p_strXml.Append("<label><![CDATA[")
                    p_strXml.Append(vntData.GetValue(1, intI))
                    p_strXml.Append("]]></label>")
                    p_strXml.Append("<bnk><![CDATA[")
                    p_strXml.Append(vntData.GetValue(2, intI))
                    p_strXml.Append("]]></bnk>")
                    p_strXml.Append("<cpt><![CDATA[")
                    p_strXml.Append(vntData.GetValue(3, intI))
                    p_strXml.Append("]]></cpt>")
                    p_strXml.Append("<date>")

                    ' A null operation date leaves <date> empty. Otherwise it is month-first for
                    ' locale 1033 and day-first for other locales.
                    If vntData.GetValue(4, intI) IsNot DBNull.Value Then
                        If GetThreadLocale() = 1033 Then
                            p_strXml.Append(CDate(vntData.GetValue(4, intI)).ToString("MM/dd/yyyy"))
                        Else
                            p_strXml.Append(CDate(vntData.GetValue(4, intI)).ToString("dd/MM/yyyy"))
                        End If
                    End If

                    p_strXml.Append("</date>")

                    p_strXml.Append("<ref><![CDATA[")
                    p_strXml.Append(vntData.GetValue(5, intI))
                    p_strXml.Append("]]></ref>")

                    ' The amount is shown only when AMOUNT and CURRENCY_AMOUNT are both present.
                    ' AmountToDbl parses it, Math.Round keeps 3 decimals, FormatISOAmount formats
                    ' it for the currency, and the currency code follows after a space.
                    If vntData.GetValue(6, intI) IsNot DBNull.Value AndAlso vntData.GetValue(7, intI) IsNot DBNull.Value Then
                        p_strXml.Append("<a><![CDATA[")
                        'value
                        p_strXml.Append(FormatISOAmount(vntData.GetValue(7, intI).ToString(), Math.Round(AmountToDbl(vntData.GetValue(6, intI).ToString()), 3)))
                        p_strXml.Append(" ")
                        'currency
                        p_strXml.Append(vntData.GetValue(7, intI))
                        p_strXml.Append("]]></a>")
                    End If

                    p_strXml.Append("<virs>")
                    ' virs carries the VIR STATUS as plain text.
                    p_strXml.Append(vntData.GetValue(8, intI))
                    p_strXml.Append("</virs>")
                    p_strXml.Append("</item>")
                Next

                p_strXml.Append("</list>")

            Else
                objRs = Nothing
            End If

            objCmd = Nothing

            objCxn.Close()
            objCxn = Nothing

            ImplListTrn = p_strXml.ToString

        Catch e As Exception
            Call FreeDbContext(objRs, objCmd, objCxn, 0)

            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[15023]" & e.Message & "<!--" & e.StackTrace & "-->")
            Else
                RaiseComException("[15023]" & e.Message)
            End If
        Finally

            'Clear objects
            '--------------
            strSQLWhere = Nothing
            strSQL = Nothing

            ' The array is cleared on every exit. vntData starts as Nothing, so this is skipped
            ' when nothing was fetched.
            If vntData IsNot Nothing Then
                Array.Clear(vntData, 0, vntData.Length)
                vntData = Nothing
            End If

        End Try
    End Function

    ''' <summary>
    ''' Extra checks for migrating mandates, keyed on the first two characters of IDCREAN. Returns 2
    ''' when an LU, NL or ES id has a DATE_SIGN text different from the fixed string for its group,
    ''' 5 when a BE id lacks REFBEFMIGR, and 0 otherwise. For LU and SK it fills an empty
    ''' REFBEFMIGR.
    ''' </summary>
    Private Function m_CtrlMigrMandat(ByRef p_oHashMandatValue As Hashtable) As Integer

        Dim strIdCrea As String = ""
        m_CtrlMigrMandat = 0


        Try


            ' IDCREAN has already passed the non-empty check in m_CtrlMandat, but Substring(0, 2)
            ' still needs at least two characters.
            strIdCrea = p_oHashMandatValue("IDCREAN").ToString().Substring(0, 2)

            ' The date test is a plain string comparison, so the same day written in any other
            ' form returns 2.
            If (String.Compare(strIdCrea, "LU") = 0 OrElse String.Compare(strIdCrea, "NL") = 0) Then
                If String.Compare(p_oHashMandatValue("DATE_SIGN").ToString(), "11/01/2009") <> 0 Then
                    Return 2
                End If
            ElseIf String.Compare(strIdCrea, "ES") = 0 Then
                If String.Compare(p_oHashMandatValue("DATE_SIGN").ToString(), "10/31/2009") <> 0 Then
                    Return 2
                End If
            End If

            ' The date rule returns first, so an LU id with a wrong date never reaches the
            ' REFBEFMIGR default below.
            If (String.Compare(strIdCrea, "BE") = 0) Then

                If String.IsNullOrEmpty(p_oHashMandatValue("REFBEFMIGR").ToString()) Then
                    Return 5
                End If
            ElseIf (String.Compare(strIdCrea, "LU") = 0) Then
                ' For LU, an empty reference before migration defaults to the current REFERENCE,
                ' which m_ImpMandatInDatabase then writes.
                If String.IsNullOrEmpty(p_oHashMandatValue("REFBEFMIGR").ToString()) Then
                    p_oHashMandatValue("REFBEFMIGR") = p_oHashMandatValue("REFERENCE")
                End If

            ElseIf (String.Compare(strIdCrea, "SK") = 0) Then
                ' For SK, an empty reference before migration becomes the literal NOTPROVIDED.
                If String.IsNullOrEmpty(p_oHashMandatValue("REFBEFMIGR").ToString()) Then
                    p_oHashMandatValue("REFBEFMIGR") = "NOTPROVIDED"
                End If

            End If


        Catch e As Exception
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[15024]" & e.Message & "<!--" & e.StackTrace & "-->")
            Else
                RaiseComException("[15024]" & e.Message)
            End If
        Finally
            strIdCrea = Nothing

        End Try

    End Function

    ''' <summary>
    ''' Turns the first three parts into their integer text, dropping leading zeros ("09" becomes
    ''' "9"), so callers can pad to two digits again. The array is a reference type, so the changes
    ''' reach the caller despite ByVal. Fewer than three parts, or a non-numeric part, make it
    ''' throw.
    ''' </summary>
    Private Sub m_NormDateParts(ByVal p_arrDate() As String)
        Dim intI As Integer
        ' Only indexes 0 to 2 are touched, so any extra parts after a third '/' are ignored.
        For intI = 0 To 2
            p_arrDate(intI) = CInt(p_arrDate(intI)).ToString()
        Next
    End Sub

End Class
