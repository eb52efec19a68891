' Chooses the import template for one payment row. A transfer-type string picks one of six
' branches. Each branch checks that the row's key fields are filled, then builds a SELECT on
' DTSPAYVIR_TEMPLATE limited to Entity_Name, AS_IMPORT=1 and that branch's VIR_TYPE number. Each
' row field must either match a template column exactly or meet a template column left as a
' wildcard, empty or null. The caller's Command runs the query, and the first TEMPLATE_NAME
' returned becomes the model and sets the found flag. The recordset is released on both the normal
' and the error path, and failures come back as a COM exception prefixed [2002].
Imports System.Runtime.InteropServices
Imports ADODB
Imports DTSCOMMONPAY.DTSCOMMONPAY.Utility
Imports System.Text

''' <summary>
''' The method below assigns WriteStackTrace and reads it again on later calls, so that flag carries
''' state from one failure to the next on the same instance.
''' </summary>
Public Class ImplIMP
    Inherits BASE

#Region "Methodes"
    ''' cette methode est appele pendant le traitement d import 
    ''' faire appuyer cette fonction sur les models
    ''' faire un select pour choisir le model qui repond à tous les critere

    Private Sub m_GetImportModel(ByRef p_oCmd As Command, ByRef p_objRs As Recordset, _
                                  ByVal p_strVirType As String, ByRef p_strModelUsed As String, _
                                  ByRef p_blnFind As Boolean)
        ' Results travel only through the ByRef outputs: p_strModelUsed receives the template name
        ' and p_blnFind says whether one was found. Only the current row of p_objRs is read, and
        ' p_oCmd keeps this query as its CommandText afterwards. The builder starts with room for
        ' 4096 characters and grows past that as needed.
        Dim strSQL As New StringBuilder("", 4096)
        ' Stays Nothing until Execute returns, so the Catch block may hand FreeDbContext either a
        ' live recordset or Nothing.
        Dim rs As Recordset = Nothing
        Try
            ' Both outputs are cleared first, so every early Return below, taken when a required
            ' field is empty, reports not found with an empty model name.
            p_blnFind = False
            p_strModelUsed = ""

            ' String.Compare with two arguments is case-sensitive, so only the exact lower-case
            ' strings vts, vdom, vint, vcom, chq and prelev select a branch. They map in that
            ' order to VIR_TYPE 1 to 6.
            If String.Compare(p_strVirType, "vts") = 0 Then  '1
                Dim blnFailed As Boolean = False
                blnFailed = False
                ' A null database value comes back as DBNull, whose ToString is an empty string,
                ' so null and empty fields both fail this check. The checks do not trim, so a
                ' field holding only spaces passes.
                If (String.IsNullOrEmpty(p_objRs.Fields("IDCAT").Value.ToString())) Then
                    blnFailed = True
                End If
                ' BANKEMET is required even though templates may hold '*' for it: the wildcard
                ' widens which templates match, not which rows may be matched.
                If (String.IsNullOrEmpty(p_objRs.Fields("BANKEMET").Value.ToString())) Then
                    blnFailed = True
                End If
                If (String.IsNullOrEmpty(p_objRs.Fields("DONORDRE").Value.ToString())) Then
                    blnFailed = True
                End If
                If (String.IsNullOrEmpty(p_objRs.Fields("ACCT_FROM").Value.ToString())) Then
                    blnFailed = True
                End If
                If (String.IsNullOrEmpty(p_objRs.Fields("PAYE").Value.ToString())) Then
                    blnFailed = True
                End If
                ' Any missing field ends the search before a query is built or run, leaving the
                ' not-found result prepared at the top.
                If blnFailed Then Return

                ' The category link table is left-joined, but the IDCAT test below sits in the
                ' WHERE clause on that table. A template with no matching DTSPAYCAT_TRANS_PAY row
                ' therefore has a null IDCAT there and is dropped.
                strSQL.Append("select DTSPAYVIR_TEMPLATE.TEMPLATE_NAME from DTSPAYVIR_TEMPLATE LEFT OUTER JOIN DTSPAYCAT_TRANS_PAY on DTSPAYCAT_TRANS_PAY.TYPETRANS=DTSPAYVIR_TEMPLATE.VIR_TYPE and DTSPAYCAT_TRANS_PAY.IDCAT=DTSPAYVIR_TEMPLATE.IDCAT and DTSPAYCAT_TRANS_PAY.VPNAME='")
                ' Entity_Name appears in both the join and the WHERE clause, so only templates and
                ' category links of the current entity take part.
                strSQL.Append(Entity_Name)
                strSQL.Append("' where DTSPAYVIR_TEMPLATE.VPNAME='")
                strSQL.Append(Entity_Name)
                ' Only templates with AS_IMPORT equal to 1 are candidates; VIR_TYPE then restricts
                ' them to this branch's transfer kind.
                strSQL.Append("' AND DTSPAYVIR_TEMPLATE.AS_IMPORT=1 ")
                strSQL.Append("AND DTSPAYVIR_TEMPLATE.VIR_TYPE=1 ")
                ' The join condition ties DTSPAYCAT_TRANS_PAY.IDCAT to the template's own IDCAT,
                ' so requiring it to equal the row's IDCAT means the template must carry that
                ' exact category, with no wildcard.
                strSQL.Append("and DTSPAYCAT_TRANS_PAY.IDCAT=N'")
                ' Each row value has its single quotes doubled before it goes inside an N'...'
                ' literal, e.g. A'B becomes A''B. IDCAT, BANKEMET, PAYE and BENEF_NAME are not
                ' trimmed, while DONORDRE, PAYEUR and ACCT_FROM are.
                strSQL.Append(p_objRs.Fields("IDCAT").Value.ToString().Replace("'", "''"))
                strSQL.Append("' and (DTSPAYVIR_TEMPLATE.BANKEMET=N'")
                strSQL.Append(p_objRs.Fields("BANKEMET").Value.ToString().Replace("'", "''").ToString())
                ' A template column matches when it equals the row value or holds '*', an empty
                ' string or null, so one generic template can cover many banks. For example, a row
                ' with BANKEMET X matches templates holding X, '*', '' or null, but not Y.
                strSQL.Append("' or DTSPAYVIR_TEMPLATE.BANKEMET=N'*' or DTSPAYVIR_TEMPLATE.BANKEMET=N'' or DTSPAYVIR_TEMPLATE.BANKEMET is null) and ")
                strSQL.Append("(DTSPAYVIR_TEMPLATE.DONORDRE=N'")
                ' Trimming here but not in the required check means a DONORDRE of three spaces
                ' passes the check and is compared as ''. Only templates whose DONORDRE is '*',
                ' empty or null can then match.
                strSQL.Append(p_objRs.Fields("DONORDRE").Value.ToString().Replace("'", "''").Trim().ToString())
                strSQL.Append("' or DTSPAYVIR_TEMPLATE.DONORDRE = N'*' or DTSPAYVIR_TEMPLATE.DONORDRE = N'' or DTSPAYVIR_TEMPLATE.DONORDRE is null)")


                'suivant la valeur du variable p_strPayeur 
                'DONORDRE DANS LE LE PROVIDER ou la valeur du donneur d'ordre saisie
                If String.IsNullOrEmpty(p_objRs.Fields("PAYEUR").Value.ToString()) Then
                    ' With no PAYEUR on the row, the template's PAYEUR is compared with the row's
                    ' DONORDRE instead. For example, DONORDRE D1 with an empty PAYEUR matches
                    ' templates whose PAYEUR is D1, '*', '' or null.
                    strSQL.Append(" and ")
                    strSQL.Append("(DTSPAYVIR_TEMPLATE.PAYEUR=N'")
                    strSQL.Append(p_objRs.Fields("DONORDRE").Value.ToString().Replace("'", "''").Trim().ToString())
                    strSQL.Append("' or DTSPAYVIR_TEMPLATE.PAYEUR = N'*' or DTSPAYVIR_TEMPLATE.PAYEUR = N'' or DTSPAYVIR_TEMPLATE.PAYEUR is null)")
                Else
                    strSQL.Append(" and ")
                    strSQL.Append("(DTSPAYVIR_TEMPLATE.PAYEUR=N'")
                    strSQL.Append(p_objRs.Fields("PAYEUR").Value.ToString().Replace("'", "''").Trim().ToString())
                    strSQL.Append("' or DTSPAYVIR_TEMPLATE.PAYEUR = N'*' or DTSPAYVIR_TEMPLATE.PAYEUR = N'' or DTSPAYVIR_TEMPLATE.PAYEUR is null)")
                End If
                strSQL.Append(" and ")


                'suivant la valeur du variable p_strAcctfrom 
                'AGENCE dans le LE PROVIDER ou la valeur du compte DEBITEUR saisie
                strSQL.Append("(DTSPAYVIR_TEMPLATE.ACCT_FROM=N'")
                ' Unlike the columns above, ACCT_FROM and PAYE accept no '*' wildcard: a template
                ' must hold the exact value or leave the column empty or null. A template with
                ' ACCT_FROM '*' therefore never matches a row's account here.
                strSQL.Append(p_objRs.Fields("ACCT_FROM").Value.ToString().Replace("'", "''").Trim().ToString())
                strSQL.Append("' or ")
                strSQL.Append("DTSPAYVIR_TEMPLATE.ACCT_FROM = N'' or DTSPAYVIR_TEMPLATE.ACCT_FROM is null) and ")
                strSQL.Append("(DTSPAYVIR_TEMPLATE.PAYE=N'")
                strSQL.Append(p_objRs.Fields("PAYE").Value.ToString().Replace("'", "''").ToString())
                strSQL.Append("' or DTSPAYVIR_TEMPLATE.PAYE='' or DTSPAYVIR_TEMPLATE.PAYE is null) ")
                ' Several templates can qualify, and the descending sort ranks them column by
                ' column starting with BANKEMET; only the first row is read. Within one column a
                ' non-empty value sorts above an empty string, while the position of '*' against
                ' an exact value and of nulls depends on the database collation and null ordering.
                strSQL.Append("order by DTSPAYVIR_TEMPLATE.BANKEMET desc, DTSPAYVIR_TEMPLATE.DONORDRE desc, DTSPAYVIR_TEMPLATE.PAYEUR desc, DTSPAYVIR_TEMPLATE.ACCT_FROM desc, ")
                ' BENEF_NAME serves only as a final tie-breaker in this branch, since the query
                ' does not filter on it.
                strSQL.Append("DTSPAYVIR_TEMPLATE.PAYE desc, DTSPAYVIR_TEMPLATE.BENEF_NAME desc")

            ElseIf String.Compare(p_strVirType, "vdom") = 0 Then  '2

                ' Same required fields and query shape as the vts branch, differing only in
                ' VIR_TYPE=2 and in how the PAYEUR test is written.
                Dim blnFailed As Boolean = False
                blnFailed = False
                If (String.IsNullOrEmpty(p_objRs.Fields("IDCAT").Value.ToString())) Then
                    blnFailed = True
                End If
                If (String.IsNullOrEmpty(p_objRs.Fields("BANKEMET").Value.ToString())) Then
                    blnFailed = True
                End If
                If (String.IsNullOrEmpty(p_objRs.Fields("DONORDRE").Value.ToString())) Then
                    blnFailed = True
                End If
                If (String.IsNullOrEmpty(p_objRs.Fields("ACCT_FROM").Value.ToString())) Then
                    blnFailed = True
                End If
                If (String.IsNullOrEmpty(p_objRs.Fields("PAYE").Value.ToString())) Then
                    blnFailed = True
                End If
                If blnFailed Then Return

                strSQL.Append("select DTSPAYVIR_TEMPLATE.TEMPLATE_NAME from DTSPAYVIR_TEMPLATE LEFT OUTER JOIN DTSPAYCAT_TRANS_PAY on DTSPAYCAT_TRANS_PAY.TYPETRANS=DTSPAYVIR_TEMPLATE.VIR_TYPE and DTSPAYCAT_TRANS_PAY.IDCAT=DTSPAYVIR_TEMPLATE.IDCAT and DTSPAYCAT_TRANS_PAY.VPNAME='")
                strSQL.Append(Entity_Name)
                strSQL.Append("' where DTSPAYVIR_TEMPLATE.VPNAME='")
                strSQL.Append(Entity_Name)
                strSQL.Append("' AND DTSPAYVIR_TEMPLATE.AS_IMPORT=1 ")
                strSQL.Append("AND DTSPAYVIR_TEMPLATE.VIR_TYPE=2 ")
                strSQL.Append("and DTSPAYCAT_TRANS_PAY.IDCAT=N'")
                strSQL.Append(p_objRs.Fields("IDCAT").Value.ToString().Replace("'", "''"))
                strSQL.Append("' and (DTSPAYVIR_TEMPLATE.BANKEMET=N'")
                strSQL.Append(p_objRs.Fields("BANKEMET").Value.ToString().Replace("'", "''").ToString())
                strSQL.Append("' or DTSPAYVIR_TEMPLATE.BANKEMET=N'*' or DTSPAYVIR_TEMPLATE.BANKEMET=N'' or DTSPAYVIR_TEMPLATE.BANKEMET is null) and ")
                strSQL.Append("(DTSPAYVIR_TEMPLATE.DONORDRE=N'")
                strSQL.Append(p_objRs.Fields("DONORDRE").Value.ToString().Replace("'", "''").Trim().ToString())
                strSQL.Append("' or DTSPAYVIR_TEMPLATE.DONORDRE = N'*' or DTSPAYVIR_TEMPLATE.DONORDRE = N'' or DTSPAYVIR_TEMPLATE.DONORDRE is null)")

                'suivant la valeur du variable p_strPayeur 
                'DONORDRE DANS LE LE PROVIDER ou la valeur du donneur d'ordre saisie
                If Not (String.IsNullOrEmpty(p_objRs.Fields("PAYEUR").Value.ToString())) Then
                    ' The PAYEUR test here uses Not with the two cases swapped: a filled PAYEUR is
                    ' compared directly and an empty one falls back to DONORDRE, which gives the
                    ' same condition as in vts.
                    strSQL.Append(" and ")
                    strSQL.Append("(DTSPAYVIR_TEMPLATE.PAYEUR=N'")
                    strSQL.Append(p_objRs.Fields("PAYEUR").Value.ToString().Replace("'", "''").Trim().ToString())
                    strSQL.Append("' or DTSPAYVIR_TEMPLATE.PAYEUR = N'*' or DTSPAYVIR_TEMPLATE.PAYEUR = N'' or DTSPAYVIR_TEMPLATE.PAYEUR is null)")
                Else
                    strSQL.Append(" and ")
                    strSQL.Append("(DTSPAYVIR_TEMPLATE.PAYEUR=N'")
                    strSQL.Append(p_objRs.Fields("DONORDRE").Value.ToString().Replace("'", "''").Trim().ToString())
                    strSQL.Append("' or DTSPAYVIR_TEMPLATE.PAYEUR = N'*' or DTSPAYVIR_TEMPLATE.PAYEUR = N'' or DTSPAYVIR_TEMPLATE.PAYEUR is null)")
                End If

                strSQL.Append(" and ")

                'suivant la valeur du variable p_strAcctfrom 
                'AGENCE dans le LE PROVIDER ou la valeur du compte DEBITEUR saisie
                strSQL.Append("(DTSPAYVIR_TEMPLATE.ACCT_FROM=N'")
                strSQL.Append(p_objRs.Fields("ACCT_FROM").Value.ToString().Replace("'", "''").Trim().ToString())
                strSQL.Append("' or ")
                strSQL.Append("DTSPAYVIR_TEMPLATE.ACCT_FROM = N'' or DTSPAYVIR_TEMPLATE.ACCT_FROM is null) and ")
                strSQL.Append("(DTSPAYVIR_TEMPLATE.PAYE=N'")
                strSQL.Append(p_objRs.Fields("PAYE").Value.ToString().Replace("'", "''").ToString())
                strSQL.Append("' or DTSPAYVIR_TEMPLATE.PAYE='' or DTSPAYVIR_TEMPLATE.PAYE is null) ")
                ' Same ranking sequence as vts, so the chosen template follows the same rules for
                ' both types.
                strSQL.Append("order by DTSPAYVIR_TEMPLATE.BANKEMET desc, DTSPAYVIR_TEMPLATE.DONORDRE desc, DTSPAYVIR_TEMPLATE.PAYEUR desc, DTSPAYVIR_TEMPLATE.ACCT_FROM desc, DTSPAYVIR_TEMPLATE.PAYE desc, DTSPAYVIR_TEMPLATE.BENEF_NAME desc")

            ElseIf String.Compare(p_strVirType, "vint") = 0 Then  '3

                ' The vint branch repeats the vts rules with VIR_TYPE=3. Its PAYE condition is
                ' split over two appends but reads the same.
                Dim blnFailed As Boolean = False
                blnFailed = False
                If (String.IsNullOrEmpty(p_objRs.Fields("IDCAT").Value.ToString())) Then
                    blnFailed = True
                End If
                If (String.IsNullOrEmpty(p_objRs.Fields("BANKEMET").Value.ToString())) Then
                    blnFailed = True
                End If
                If (String.IsNullOrEmpty(p_objRs.Fields("DONORDRE").Value.ToString())) Then
                    blnFailed = True
                End If
                If (String.IsNullOrEmpty(p_objRs.Fields("ACCT_FROM").Value.ToString())) Then
                    blnFailed = True
                End If
                If (String.IsNullOrEmpty(p_objRs.Fields("PAYE").Value.ToString())) Then
                    blnFailed = True
                End If
                If blnFailed Then Return

                strSQL.Append("select DTSPAYVIR_TEMPLATE.TEMPLATE_NAME from DTSPAYVIR_TEMPLATE LEFT OUTER JOIN DTSPAYCAT_TRANS_PAY on DTSPAYCAT_TRANS_PAY.TYPETRANS=DTSPAYVIR_TEMPLATE.VIR_TYPE and DTSPAYCAT_TRANS_PAY.IDCAT=DTSPAYVIR_TEMPLATE.IDCAT and DTSPAYCAT_TRANS_PAY.VPNAME='")
                strSQL.Append(Entity_Name)
                strSQL.Append("' where DTSPAYVIR_TEMPLATE.VPNAME='")
                strSQL.Append(Entity_Name)
                strSQL.Append("' AND DTSPAYVIR_TEMPLATE.AS_IMPORT=1 ")
                strSQL.Append("AND DTSPAYVIR_TEMPLATE.VIR_TYPE=3 ")
                strSQL.Append("and DTSPAYCAT_TRANS_PAY.IDCAT=N'")
                strSQL.Append(p_objRs.Fields("IDCAT").Value.ToString().Replace("'", "''"))
                strSQL.Append("' and (DTSPAYVIR_TEMPLATE.BANKEMET=N'")
                strSQL.Append(p_objRs.Fields("BANKEMET").Value.ToString().Replace("'", "''").ToString())
                strSQL.Append("' or DTSPAYVIR_TEMPLATE.BANKEMET=N'*' or DTSPAYVIR_TEMPLATE.BANKEMET=N'' or DTSPAYVIR_TEMPLATE.BANKEMET is null) and ")
                strSQL.Append("(DTSPAYVIR_TEMPLATE.DONORDRE=N'")
                strSQL.Append(p_objRs.Fields("DONORDRE").Value.ToString().Replace("'", "''").Trim().ToString())
                strSQL.Append("' or DTSPAYVIR_TEMPLATE.DONORDRE = N'*' or DTSPAYVIR_TEMPLATE.DONORDRE = N'' or DTSPAYVIR_TEMPLATE.DONORDRE is null)")


                'suivant la valeur du variable p_strPayeur 
                'DONORDRE DANS LE LE PROVIDER ou la valeur du donneur d'ordre saisie
                If String.IsNullOrEmpty(p_objRs.Fields("PAYEUR").Value.ToString()) Then
                    strSQL.Append(" and ")
                    strSQL.Append("(DTSPAYVIR_TEMPLATE.PAYEUR=N'")
                    strSQL.Append(p_objRs.Fields("DONORDRE").Value.ToString().Replace("'", "''").Trim().ToString())
                    strSQL.Append("' or DTSPAYVIR_TEMPLATE.PAYEUR = N'*' or DTSPAYVIR_TEMPLATE.PAYEUR = N'' or DTSPAYVIR_TEMPLATE.PAYEUR is null)")
                Else
                    strSQL.Append(" and ")
                    strSQL.Append("(DTSPAYVIR_TEMPLATE.PAYEUR=N'")
                    strSQL.Append(p_objRs.Fields("PAYEUR").Value.ToString().Replace("'", "''").Trim().ToString())
                    strSQL.Append("' or DTSPAYVIR_TEMPLATE.PAYEUR = N'*' or DTSPAYVIR_TEMPLATE.PAYEUR = N'' or DTSPAYVIR_TEMPLATE.PAYEUR is null)")
                End If

                strSQL.Append(" and ")

                'suivant la valeur du variable p_strAcctfrom 
                'AGENCE dans le LE PROVIDER ou la valeur du compte DEBITEUR saisie
                strSQL.Append("(DTSPAYVIR_TEMPLATE.ACCT_FROM=N'")
                strSQL.Append(p_objRs.Fields("ACCT_FROM").Value.ToString().Replace("'", "''").Trim().ToString())
                strSQL.Append("' or ")
                strSQL.Append("DTSPAYVIR_TEMPLATE.ACCT_FROM = N'' or DTSPAYVIR_TEMPLATE.ACCT_FROM is null) and ")
                strSQL.Append("(DTSPAYVIR_TEMPLATE.PAYE=N'")
                strSQL.Append(p_objRs.Fields("PAYE").Value.ToString().Replace("'", "''").ToString())
                strSQL.Append("' or DTSPAYVIR_TEMPLATE.PAYE=N'' ")
                strSQL.Append("or DTSPAYVIR_TEMPLATE.PAYE is null) ")
                strSQL.Append("order by DTSPAYVIR_TEMPLATE.BANKEMET desc, DTSPAYVIR_TEMPLATE.DONORDRE desc, DTSPAYVIR_TEMPLATE.PAYEUR desc, DTSPAYVIR_TEMPLATE.ACCT_FROM desc, DTSPAYVIR_TEMPLATE.PAYE desc, DTSPAYVIR_TEMPLATE.BENEF_NAME desc")

            ElseIf String.Compare(p_strVirType, "vcom") = 0 Then  '4 

                ' vcom adds BENEF_NAME to the required fields and has no PAYEUR filter at all, so
                ' type 4 templates match whatever their PAYEUR column holds.
                Dim blnFailed As Boolean = False
                blnFailed = False
                If (String.IsNullOrEmpty(p_objRs.Fields("IDCAT").Value.ToString())) Then
                    blnFailed = True
                End If
                If (String.IsNullOrEmpty(p_objRs.Fields("BANKEMET").Value.ToString())) Then
                    blnFailed = True
                End If
                If (String.IsNullOrEmpty(p_objRs.Fields("DONORDRE").Value.ToString())) Then
                    blnFailed = True
                End If
                If (String.IsNullOrEmpty(p_objRs.Fields("ACCT_FROM").Value.ToString())) Then
                    blnFailed = True
                End If
                If (String.IsNullOrEmpty(p_objRs.Fields("PAYE").Value.ToString())) Then
                    blnFailed = True
                End If
                If (String.IsNullOrEmpty(p_objRs.Fields("BENEF_NAME").Value.ToString())) Then
                    blnFailed = True
                End If
                If blnFailed Then Return

                strSQL.Append("select DTSPAYVIR_TEMPLATE.TEMPLATE_NAME from DTSPAYVIR_TEMPLATE LEFT OUTER JOIN DTSPAYCAT_TRANS_PAY on DTSPAYCAT_TRANS_PAY.TYPETRANS=DTSPAYVIR_TEMPLATE.VIR_TYPE and DTSPAYCAT_TRANS_PAY.IDCAT=DTSPAYVIR_TEMPLATE.IDCAT and DTSPAYCAT_TRANS_PAY.VPNAME='")
                strSQL.Append(Entity_Name)
                strSQL.Append("' where DTSPAYVIR_TEMPLATE.VPNAME='")
                strSQL.Append(Entity_Name)
                strSQL.Append("' AND DTSPAYVIR_TEMPLATE.AS_IMPORT=1 ")
                strSQL.Append("AND DTSPAYVIR_TEMPLATE.VIR_TYPE=4 ")
                strSQL.Append("and DTSPAYCAT_TRANS_PAY.IDCAT=N'")
                strSQL.Append(p_objRs.Fields("IDCAT").Value.ToString().Replace("'", "''"))
                strSQL.Append("' and (DTSPAYVIR_TEMPLATE.BANKEMET=N'")
                strSQL.Append(p_objRs.Fields("BANKEMET").Value.ToString().Replace("'", "''").ToString())
                strSQL.Append("' or DTSPAYVIR_TEMPLATE.BANKEMET=N'*' or DTSPAYVIR_TEMPLATE.BANKEMET=N'' or DTSPAYVIR_TEMPLATE.BANKEMET is null) and ")
                strSQL.Append("(DTSPAYVIR_TEMPLATE.DONORDRE=N'")
                strSQL.Append(p_objRs.Fields("DONORDRE").Value.ToString().Replace("'", "''").Trim().ToString())
                strSQL.Append("' or DTSPAYVIR_TEMPLATE.DONORDRE = N'*' or DTSPAYVIR_TEMPLATE.DONORDRE = N'' or DTSPAYVIR_TEMPLATE.DONORDRE is null)")

                'suivant la valeur du variable p_strAcctfrom 
                'AGENCE dans le LE PROVIDER ou la valeur du compte DEBITEUR saisie
                strSQL.Append(" and ")
                ' ACCT_FROM keeps the exact-or-empty-or-null rule in this branch too, so a '*'
                ' there excludes the template.
                strSQL.Append("(DTSPAYVIR_TEMPLATE.ACCT_FROM=N'")
                strSQL.Append(p_objRs.Fields("ACCT_FROM").Value.ToString().Replace("'", "''").Trim().ToString())
                strSQL.Append("' or ")
                strSQL.Append("DTSPAYVIR_TEMPLATE.ACCT_FROM = N'' or DTSPAYVIR_TEMPLATE.ACCT_FROM is null) and ")
                strSQL.Append("(DTSPAYVIR_TEMPLATE.PAYE=N'")
                strSQL.Append(p_objRs.Fields("PAYE").Value.ToString().Replace("'", "''").ToString())
                strSQL.Append("' or DTSPAYVIR_TEMPLATE.PAYE = N'' or DTSPAYVIR_TEMPLATE.PAYE is null)")
                strSQL.Append(" and ")
                ' BENEF_NAME, like ACCT_FROM and PAYE, matches only exactly or against an empty or
                ' null template value, and it is compared untrimmed.
                strSQL.Append("(DTSPAYVIR_TEMPLATE.BENEF_NAME=N'")
                strSQL.Append(p_objRs.Fields("BENEF_NAME").Value.ToString().Replace("'", "''").ToString())
                strSQL.Append("' or DTSPAYVIR_TEMPLATE.BENEF_NAME=N'' ")
                strSQL.Append("or DTSPAYVIR_TEMPLATE.BENEF_NAME is null) ")
                ' PAYEUR is left out of this ordering because nothing in this branch filters on
                ' it.
                strSQL.Append("order by DTSPAYVIR_TEMPLATE.BANKEMET desc, DTSPAYVIR_TEMPLATE.DONORDRE desc, DTSPAYVIR_TEMPLATE.ACCT_FROM desc, DTSPAYVIR_TEMPLATE.PAYE desc, DTSPAYVIR_TEMPLATE.BENEF_NAME desc")

            ElseIf String.Compare(p_strVirType, "chq") = 0 Then '5

                ' chq requires PAYEUR and BENEF_NAME but not PAYE, and the query has no PAYE test,
                ' so a template's PAYE column has no effect on matching for VIR_TYPE=5.
                Dim blnFailed As Boolean = False
                blnFailed = False
                If (String.IsNullOrEmpty(p_objRs.Fields("IDCAT").Value.ToString())) Then
                    blnFailed = True
                End If
                If (String.IsNullOrEmpty(p_objRs.Fields("BANKEMET").Value.ToString())) Then
                    blnFailed = True
                End If
                If (String.IsNullOrEmpty(p_objRs.Fields("DONORDRE").Value.ToString())) Then
                    blnFailed = True
                End If
                If (String.IsNullOrEmpty(p_objRs.Fields("ACCT_FROM").Value.ToString())) Then
                    blnFailed = True
                End If
                If (String.IsNullOrEmpty(p_objRs.Fields("PAYEUR").Value.ToString())) Then
                    blnFailed = True
                End If
                If (String.IsNullOrEmpty(p_objRs.Fields("BENEF_NAME").Value.ToString())) Then
                    blnFailed = True
                End If
                If blnFailed Then Return

                strSQL.Append("select DTSPAYVIR_TEMPLATE.TEMPLATE_NAME from DTSPAYVIR_TEMPLATE LEFT OUTER JOIN DTSPAYCAT_TRANS_PAY on DTSPAYCAT_TRANS_PAY.TYPETRANS=DTSPAYVIR_TEMPLATE.VIR_TYPE and DTSPAYCAT_TRANS_PAY.IDCAT=DTSPAYVIR_TEMPLATE.IDCAT and DTSPAYCAT_TRANS_PAY.VPNAME='")
                strSQL.Append(Entity_Name)
                strSQL.Append("' where DTSPAYVIR_TEMPLATE.VPNAME='")
                strSQL.Append(Entity_Name)
                strSQL.Append("' AND DTSPAYVIR_TEMPLATE.AS_IMPORT=1 ")
                strSQL.Append("AND DTSPAYVIR_TEMPLATE.VIR_TYPE=5 ")
                strSQL.Append("and DTSPAYCAT_TRANS_PAY.IDCAT=N'")
                strSQL.Append(p_objRs.Fields("IDCAT").Value.ToString().Replace("'", "''"))
                strSQL.Append("' and (DTSPAYVIR_TEMPLATE.BANKEMET=N'")
                strSQL.Append(p_objRs.Fields("BANKEMET").Value.ToString().Replace("'", "''").ToString())
                strSQL.Append("' or DTSPAYVIR_TEMPLATE.BANKEMET=N'*' or DTSPAYVIR_TEMPLATE.BANKEMET=N'' or DTSPAYVIR_TEMPLATE.BANKEMET is null) and ")
                strSQL.Append("(DTSPAYVIR_TEMPLATE.DONORDRE=N'")
                strSQL.Append(p_objRs.Fields("DONORDRE").Value.ToString().Replace("'", "''").Trim().ToString())
                strSQL.Append("' or DTSPAYVIR_TEMPLATE.DONORDRE = N'*' or DTSPAYVIR_TEMPLATE.DONORDRE = N'' or DTSPAYVIR_TEMPLATE.DONORDRE is null) ")


                'suivant la valeur du variable p_strAcctfrom 
                'AGENCE dans le LE PROVIDER ou la valeur du compte DEBITEUR saisie
                strSQL.Append("and ")
                strSQL.Append("(DTSPAYVIR_TEMPLATE.ACCT_FROM=N'")
                strSQL.Append(p_objRs.Fields("ACCT_FROM").Value.ToString().Replace("'", "''").Trim().ToString())
                strSQL.Append("' or ")
                strSQL.Append("DTSPAYVIR_TEMPLATE.ACCT_FROM = N'' or DTSPAYVIR_TEMPLATE.ACCT_FROM is null) and ")
                ' PAYEUR is required here and compared directly, with no fallback to DONORDRE as
                ' in the vts, vdom and vint branches, and it keeps the '*' wildcard.
                strSQL.Append("(DTSPAYVIR_TEMPLATE.PAYEUR=N'")
                strSQL.Append(p_objRs.Fields("PAYEUR").Value.ToString().Replace("'", "''").Trim().ToString())
                strSQL.Append("' or DTSPAYVIR_TEMPLATE.PAYEUR = N'*' or DTSPAYVIR_TEMPLATE.PAYEUR = N'' or DTSPAYVIR_TEMPLATE.PAYEUR is null) ")
                strSQL.Append("and ")
                strSQL.Append("(DTSPAYVIR_TEMPLATE.BENEF_NAME=N'")
                strSQL.Append(p_objRs.Fields("BENEF_NAME").Value.ToString().Replace("'", "''").ToString())
                strSQL.Append("' or DTSPAYVIR_TEMPLATE.BENEF_NAME=N'' or DTSPAYVIR_TEMPLATE.BENEF_NAME is null)")
                strSQL.Append(" order by DTSPAYVIR_TEMPLATE.BANKEMET desc, DTSPAYVIR_TEMPLATE.DONORDRE desc, DTSPAYVIR_TEMPLATE.ACCT_FROM desc, DTSPAYVIR_TEMPLATE.PAYEUR desc, DTSPAYVIR_TEMPLATE.BENEF_NAME desc")

            ElseIf String.Compare(p_strVirType, "prelev") = 0 Then '6

                ' prelev requires PAYE and BENEF_NAME but not DONORDRE, yet the query still
                ' filters on DONORDRE. An empty DONORDRE produces DONORDRE=N'', so only templates
                ' with '*', empty or null DONORDRE qualify.
                Dim blnFailed As Boolean = False
                blnFailed = False
                If (String.IsNullOrEmpty(p_objRs.Fields("IDCAT").Value.ToString())) Then
                    blnFailed = True
                End If
                If (String.IsNullOrEmpty(p_objRs.Fields("BANKEMET").Value.ToString())) Then
                    blnFailed = True
                End If
                If (String.IsNullOrEmpty(p_objRs.Fields("PAYE").Value.ToString())) Then
                    blnFailed = True
                End If
                If (String.IsNullOrEmpty(p_objRs.Fields("ACCT_FROM").Value.ToString())) Then
                    blnFailed = True
                End If
                If (String.IsNullOrEmpty(p_objRs.Fields("BENEF_NAME").Value.ToString())) Then
                    blnFailed = True
                End If
                If blnFailed Then Return

                strSQL.Append("select DTSPAYVIR_TEMPLATE.TEMPLATE_NAME from DTSPAYVIR_TEMPLATE LEFT OUTER JOIN DTSPAYCAT_TRANS_PAY on DTSPAYCAT_TRANS_PAY.TYPETRANS=DTSPAYVIR_TEMPLATE.VIR_TYPE and DTSPAYCAT_TRANS_PAY.IDCAT=DTSPAYVIR_TEMPLATE.IDCAT and DTSPAYCAT_TRANS_PAY.VPNAME='")
                strSQL.Append(Entity_Name)
                strSQL.Append("' where DTSPAYVIR_TEMPLATE.VPNAME='")
                strSQL.Append(Entity_Name)
                strSQL.Append("' AND DTSPAYVIR_TEMPLATE.AS_IMPORT=1 ")
                strSQL.Append("AND DTSPAYVIR_TEMPLATE.VIR_TYPE=6 ")
                strSQL.Append("and DTSPAYCAT_TRANS_PAY.IDCAT=N'")
                strSQL.Append(p_objRs.Fields("IDCAT").Value.ToString().Replace("'", "''"))
                strSQL.Append("' and (DTSPAYVIR_TEMPLATE.BANKEMET=N'")
                strSQL.Append(p_objRs.Fields("BANKEMET").Value.ToString().Replace("'", "''").ToString())
                strSQL.Append("' or DTSPAYVIR_TEMPLATE.BANKEMET=N'*' or DTSPAYVIR_TEMPLATE.BANKEMET=N'' or DTSPAYVIR_TEMPLATE.BANKEMET is null) and ")
                strSQL.Append("(DTSPAYVIR_TEMPLATE.DONORDRE=N'")
                strSQL.Append(p_objRs.Fields("DONORDRE").Value.ToString().Replace("'", "''").Trim().ToString())
                strSQL.Append("' or DTSPAYVIR_TEMPLATE.DONORDRE = N'*' or DTSPAYVIR_TEMPLATE.DONORDRE = N'' or DTSPAYVIR_TEMPLATE.DONORDRE is null) ")

                ' PAYE is tested before ACCT_FROM here, and the ORDER BY uses the same sequence,
                ' so PAYE outranks ACCT_FROM when ranking prelev templates.
                strSQL.Append("and ")
                strSQL.Append("(DTSPAYVIR_TEMPLATE.PAYE=N'")
                strSQL.Append(p_objRs.Fields("PAYE").Value.ToString().Replace("'", "''").ToString())
                strSQL.Append("' or DTSPAYVIR_TEMPLATE.PAYE = N'' or DTSPAYVIR_TEMPLATE.PAYE is null) ")

                'suivant la valeur du variable p_strAcctfrom 
                'AGENCE dans le LE PROVIDER ou la valeur du compte DEBITEUR saisie
                strSQL.Append("and ")
                strSQL.Append("(DTSPAYVIR_TEMPLATE.ACCT_FROM=N'")
                strSQL.Append(p_objRs.Fields("ACCT_FROM").Value.ToString().Replace("'", "''").Trim().ToString())
                strSQL.Append("' or ")
                strSQL.Append("DTSPAYVIR_TEMPLATE.ACCT_FROM = N'' or DTSPAYVIR_TEMPLATE.ACCT_FROM is null) and ")
                strSQL.Append("(DTSPAYVIR_TEMPLATE.BENEF_NAME=N'")
                strSQL.Append(p_objRs.Fields("BENEF_NAME").Value.ToString().Replace("'", "''").ToString())
                strSQL.Append("' or DTSPAYVIR_TEMPLATE.BENEF_NAME=N'' or DTSPAYVIR_TEMPLATE.BENEF_NAME is null)")
                strSQL.Append(" order by DTSPAYVIR_TEMPLATE.BANKEMET desc, DTSPAYVIR_TEMPLATE.DONORDRE desc, DTSPAYVIR_TEMPLATE.PAYE desc, DTSPAYVIR_TEMPLATE.ACCT_FROM desc, DTSPAYVIR_TEMPLATE.BENEF_NAME desc")

            End If


            ' The finished text replaces whatever CommandText the caller's command held and is
            ' still there after return.
            p_oCmd.CommandText = strSQL.ToString

            ' Reflection.Missing.Value fills the optional COM arguments of the ADO Command.Execute
            ' call. The -1 passed as Options is ADO's adOptionUnspecified, so no extra execute
            ' options are given.
            Dim varRecordsAffected As Object = Reflection.Missing.Value
            Dim varParameters As Object = Reflection.Missing.Value

            rs = p_oCmd.Execute(varRecordsAffected, varParameters, -1)

            ' Only the first row is read, and after the ORDER BY it is the best-ranked template.
            ' EOF means no template qualified, so the cleared outputs stand.
            If Not rs.EOF Then
                ' Field 0 is TEMPLATE_NAME, the only selected column. A null name becomes an empty
                ' string here, yet the found flag is still set.
                p_strModelUsed = rs.Fields(0).Value.ToString
                p_blnFind = True
            End If

            ' Only rs is handed to FreeDbContext. Nothing is passed for command and
            ' connection instead of p_oCmd.
            'close des recordsets 
            FreeDbContext(rs, Nothing, Nothing, 0)
            'init
            strSQL = Nothing

        Catch ex As Exception
            ' The error path drops the builder and releases rs just as the normal path does. It is
            ' reached by a field name absent from p_objRs as well as by a failing Execute.
            strSQL = Nothing
            ' rs may still be Nothing here if the failure came before Execute.
            'close des recordsets 
            FreeDbContext(rs, Nothing, Nothing, 0)
            ' Only the first failure that reaches this point includes the stack trace, placed
            ' between <!-- and --> after the message. The flag is not reset in this method, so
            ' every later failure raises just the [2002]-prefixed message.
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[2002]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[2002]" & ex.Message)
            End If
        End Try
    End Sub

#End Region

End Class
