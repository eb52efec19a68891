' Builds pieces of SQL text for report extractions. It appends to StringBuilders and fills ByRef
' strings, and callers join these into a full SELECT. m_GetSqlElmntForMdteExternFile supplies the
' field list, FROM list and base WHERE for mandate extracts, while m_GetMdteConstraint appends
' further AND clauses for status and date windows, choosing date syntax from Dsn_FiType.
' m_GetSqlElmntForXuFile does the same for transfer-type extracts and returns the numeric
' transaction code. Errors go through RaiseComException, and the two Try blocks prefix [9018] or
' [9017] and attach the stack trace only while WriteStackTrace is still False.
Imports System.Text
Imports DTSCOMMONPAY.fonc

Public Class ImplEXP
    Inherits BASE

#Region " Methods of Classe ImplEXP "

    'Fonction permettant de construire le groupe de contraint pour les Mandats	
    Private Sub m_GetMdteConstraint(ByRef p_strConstraint As StringBuilder, ByRef p_oValues As REQUESTDATA)
        ' Holds the day offset for each of the three date filters in turn; it is reassigned before
        ' each use. A negative offset means that many days back up to today, a positive one means
        ' today up to that many days ahead, and zero means today alone.
        Dim p_inToday As Integer

        'Status
        If Not p_oValues.Item("MDTES") Is Nothing AndAlso Not String.IsNullOrEmpty(p_oValues.Item("MDTES").ToString) Then
            ' Every clause begins with AND, so the caller must place these after an existing
            ' condition. Example: MDTES "1, 3" yields " AND MDTE.STATUS in(1,3)".
            p_strConstraint.Append(" AND MDTE.STATUS in(")
            Dim h_strSep As String = ""
            ' Split keeps empty pieces, so "1,,3" or a trailing comma produces an empty piece that
            ' fails TryParse below.
            For Each h_strStatus As String In p_oValues.Item("MDTES").ToString.Split(","c)
                Dim h_inStatus As Integer
                ' Only pieces that parse as Integer are accepted, and the parsed number is
                ' appended rather than the raw text, so surrounding spaces and leading zeros do
                ' not reach the SQL.
                If Not Integer.TryParse(h_strStatus.Trim, h_inStatus) Then
                    RaiseComException("Unknown Status")
                End If
                ' The separator is empty for the first status and a comma afterwards, which avoids
                ' a leading or trailing comma inside the parentheses.
                p_strConstraint.Append(h_strSep)
                p_strConstraint.Append(h_inStatus)
                h_strSep = ","
            Next
            ' Closes the IN list opened above; at least one status is always written, because an
            ' empty MDTES value skips the whole block.
            p_strConstraint.Append(")")
        End If

        'Creation Mandat

        If Not p_oValues.Item("MDTEDATECREA") Is Nothing AndAlso Not String.IsNullOrEmpty(p_oValues.Item("MDTEDATECREA").ToString) Then

            ' CInt throws if the value is not numeric, and this method has no Try, so that
            ' exception goes straight to the caller.
            p_inToday = CInt(p_oValues.Item("MDTEDATECREA"))

            ' Dsn_FiType picks how the time part is dropped. Type 2 uses trunc and SYSDATE, type 3
            ' casts to DATE against CURRENT_DATE, and any other value floors the float form of the
            ' datetime against getdate().
            If Dsn_FiType = 2 Then
                ' Example with -7 and Dsn_FiType 2: "AND trunc(MDTE.DATE_TIME_CREA) <=
                ' trunc(SYSDATE) AND trunc(MDTE.DATE_TIME_CREA) >= trunc(SYSDATE) - 7" selects the
                ' last seven days plus today, both ends inclusive.
                If p_inToday < 0 Then
                    p_strConstraint.Append(" AND trunc(MDTE.DATE_TIME_CREA) ")
                    p_strConstraint.Append(" <= trunc(SYSDATE)")

                    p_strConstraint.Append(" AND trunc(MDTE.DATE_TIME_CREA) ")
                    p_strConstraint.Append(" >= trunc(SYSDATE) - ")
                    p_strConstraint.Append(Math.Abs(p_inToday))
                ElseIf p_inToday > 0 Then
                    ' A positive offset such as 3 selects today through three days ahead, both
                    ' bounds inclusive.
                    p_strConstraint.Append(" AND trunc(MDTE.DATE_TIME_CREA) ")
                    p_strConstraint.Append(" >= trunc(SYSDATE)")

                    p_strConstraint.Append(" AND trunc(MDTE.DATE_TIME_CREA) ")
                    p_strConstraint.Append(" <= trunc(SYSDATE) + ")
                    p_strConstraint.Append(Math.Abs(p_inToday))
                ElseIf p_inToday = 0 Then
                    p_strConstraint.Append(" AND trunc(MDTE.DATE_TIME_CREA) ")
                    p_strConstraint.Append(" = trunc(SYSDATE)")
                End If

            ElseIf Dsn_FiType = 3 Then
                ' Same three-way window as the branch above; only the truncation function and the
                ' current-date keyword differ.
                If p_inToday < 0 Then
                    p_strConstraint.Append(" AND cast(MDTE.DATE_TIME_CREA AS DATE) ")
                    p_strConstraint.Append(" <= CURRENT_DATE")

                    p_strConstraint.Append(" AND cast(MDTE.DATE_TIME_CREA AS DATE) ")
                    p_strConstraint.Append(" >= CURRENT_DATE - ")
                    p_strConstraint.Append(Math.Abs(p_inToday))
                ElseIf p_inToday > 0 Then
                    p_strConstraint.Append(" AND cast(MDTE.DATE_TIME_CREA AS DATE) ")
                    p_strConstraint.Append(" >= CURRENT_DATE")

                    p_strConstraint.Append(" AND cast(MDTE.DATE_TIME_CREA AS DATE) ")
                    p_strConstraint.Append(" <= CURRENT_DATE + ")
                    p_strConstraint.Append(Math.Abs(p_inToday))
                ElseIf p_inToday = 0 Then
                    p_strConstraint.Append(" AND cast(MDTE.DATE_TIME_CREA AS DATE) ")
                    p_strConstraint.Append(" = CURRENT_DATE")
                End If
            Else
                ' Casting a datetime to float and flooring it keeps only the whole day, so
                ' comparisons ignore the time of day. Adding or subtracting the integer offset
                ' then shifts the bound by whole days.
                If p_inToday < 0 Then
                    p_strConstraint.Append(" AND CAST(FLOOR(CAST(MDTE.DATE_TIME_CREA AS float)) AS datetime) ")
                    p_strConstraint.Append(" <= CAST(FLOOR(CAST( getdate() AS float)) AS datetime)")

                    p_strConstraint.Append(" AND CAST(FLOOR(CAST(MDTE.DATE_TIME_CREA AS float)) AS datetime) ")
                    p_strConstraint.Append(" >= CAST(FLOOR(CAST( getdate() AS float)) AS datetime) - ")
                    p_strConstraint.Append(Math.Abs(p_inToday))
                ElseIf p_inToday > 0 Then
                    p_strConstraint.Append(" AND CAST(FLOOR(CAST(MDTE.DATE_TIME_CREA AS float)) AS datetime) ")
                    p_strConstraint.Append(" >= CAST(FLOOR(CAST( getdate() AS float)) AS datetime)")

                    p_strConstraint.Append(" AND CAST(FLOOR(CAST(MDTE.DATE_TIME_CREA AS float)) AS datetime) ")
                    p_strConstraint.Append(" <= CAST(FLOOR(CAST( getdate() AS float)) AS datetime) + ")
                    p_strConstraint.Append(Math.Abs(p_inToday))
                ElseIf p_inToday = 0 Then
                    p_strConstraint.Append(" AND CAST(FLOOR(CAST(MDTE.DATE_TIME_CREA AS float)) AS datetime) ")
                    p_strConstraint.Append(" = CAST(FLOOR(CAST( getdate() AS float)) AS datetime)")
                End If
            End If

        End If

        'Date de signature
        If Not p_oValues.Item("MDTEDATES") Is Nothing AndAlso Not String.IsNullOrEmpty(p_oValues.Item("MDTEDATES").ToString) Then
            ' For the signature-date filter, the mandate row itself is not tested. Instead, a
            ' matching history row must exist whose creation date falls inside the window.
            p_inToday = CInt(p_oValues.Item("MDTEDATES"))
            p_strConstraint.Append(" AND EXISTS ( SELECT MDTEHST.IDMANDATHST FROM ")
            ' FORMAT MDTEXU or MDTEL1000 selects the MDTMASTERHST history table, and any other
            ' value selects MANDATHST. Both get the alias MDTEHST, so the date clauses below are
            ' the same text for either table.
            p_strConstraint.Append(If(String.Compare(p_oValues.Item("FORMAT").ToString, "MDTEXU") = 0 OrElse String.Compare(p_oValues.Item("FORMAT").ToString, "MDTEL1000") = 0, "MDTMASTERHST", "MANDATHST"))
            ' A history row counts only if it has the mandate's current status and its action
            ' (ID_ACTION in MDTMASTERHST, IDACTION in MANDATHST) is not 20.
            p_strConstraint.Append(If(String.Compare(p_oValues.Item("FORMAT").ToString, "MDTEXU") = 0 OrElse String.Compare(p_oValues.Item("FORMAT").ToString, "MDTEL1000") = 0, " MDTEHST WHERE MDTEHST.ID_ACTION <> 20", " MDTEHST WHERE MDTEHST.IDACTION <> 20"))
            ' Links the subquery to the outer mandate through the MDTE alias, so the outer query
            ' must expose the mandate table under that name.
            p_strConstraint.Append(" AND MDTEHST.IDMANDAT = MDTE.IDMANDAT AND MDTEHST.STATUS = MDTE.STATUS ")

            ' Same offset rules and dialect choice as the creation filter, but applied to the
            ' history row's DATE_TIME_CREA.
            If Dsn_FiType = 2 Then
                If p_inToday < 0 Then
                    p_strConstraint.Append(" AND trunc(MDTEHST.DATE_TIME_CREA) ")
                    p_strConstraint.Append(" <= trunc(SYSDATE)")

                    p_strConstraint.Append(" AND trunc(MDTEHST.DATE_TIME_CREA) ")
                    p_strConstraint.Append(" >= trunc(SYSDATE) - ")
                    p_strConstraint.Append(Math.Abs(p_inToday))
                ElseIf p_inToday > 0 Then
                    p_strConstraint.Append(" AND trunc(MDTEHST.DATE_TIME_CREA) ")
                    p_strConstraint.Append(" >= trunc(SYSDATE)")

                    p_strConstraint.Append(" AND trunc(MDTEHST.DATE_TIME_CREA) ")
                    p_strConstraint.Append(" <= trunc(SYSDATE) + ")
                    p_strConstraint.Append(Math.Abs(p_inToday))
                ElseIf p_inToday = 0 Then
                    p_strConstraint.Append(" AND trunc(MDTEHST.DATE_TIME_CREA) ")
                    p_strConstraint.Append(" = trunc(SYSDATE)")
                End If

            ElseIf Dsn_FiType = 3 Then

                If p_inToday < 0 Then
                    p_strConstraint.Append(" AND cast(MDTEHST.DATE_TIME_CREA AS DATE) ")
                    p_strConstraint.Append(" <= CURRENT_DATE")

                    p_strConstraint.Append(" AND cast(MDTEHST.DATE_TIME_CREA AS DATE) ")
                    p_strConstraint.Append(" >= CURRENT_DATE - ")
                    p_strConstraint.Append(Math.Abs(p_inToday))
                ElseIf p_inToday > 0 Then
                    p_strConstraint.Append(" AND cast(MDTEHST.DATE_TIME_CREA AS DATE) ")
                    p_strConstraint.Append(" >= CURRENT_DATE")

                    p_strConstraint.Append(" AND cast(MDTEHST.DATE_TIME_CREA AS DATE) ")
                    p_strConstraint.Append(" <= CURRENT_DATE + ")
                    p_strConstraint.Append(Math.Abs(p_inToday))
                ElseIf p_inToday = 0 Then
                    p_strConstraint.Append(" AND cast(MDTEHST.DATE_TIME_CREA AS DATE) ")
                    p_strConstraint.Append(" = CURRENT_DATE")
                End If
            Else
                If p_inToday < 0 Then
                    p_strConstraint.Append(" AND CAST(FLOOR(CAST(MDTEHST.DATE_TIME_CREA AS float)) AS datetime) ")
                    p_strConstraint.Append(" <= CAST(FLOOR(CAST( getdate() AS float)) AS datetime)")

                    p_strConstraint.Append(" AND CAST(FLOOR(CAST(MDTEHST.DATE_TIME_CREA AS float)) AS datetime) ")
                    p_strConstraint.Append(" >= CAST(FLOOR(CAST( getdate() AS float)) AS datetime) - ")
                    p_strConstraint.Append(Math.Abs(p_inToday))
                ElseIf p_inToday > 0 Then
                    p_strConstraint.Append(" AND CAST(FLOOR(CAST(MDTEHST.DATE_TIME_CREA AS float)) AS datetime) ")
                    p_strConstraint.Append(" >= CAST(FLOOR(CAST( getdate() AS float)) AS datetime)")

                    p_strConstraint.Append(" AND CAST(FLOOR(CAST(MDTEHST.DATE_TIME_CREA AS float)) AS datetime) ")
                    p_strConstraint.Append(" <= CAST(FLOOR(CAST( getdate() AS float)) AS datetime) + ")
                    p_strConstraint.Append(Math.Abs(p_inToday))
                ElseIf p_inToday = 0 Then
                    p_strConstraint.Append(" AND CAST(FLOOR(CAST(MDTEHST.DATE_TIME_CREA AS float)) AS datetime) ")
                    p_strConstraint.Append(" = CAST(FLOOR(CAST( getdate() AS float)) AS datetime)")
                End If
            End If

            ' Closes the EXISTS. The date conditions above must be appended before this so that
            ' they restrict the history row and not the outer query.
            p_strConstraint.Append(")")
        End If

        ' Unlike the signature filter, these clauses are added at the outer level and name MDTEHST
        ' directly. They therefore depend on an MDTEHST alias in the outer FROM, such as the
        ' joined history derived table that m_GetSqlElmntForMdteExternFile places in p_strTab.
        If Not p_oValues.Item("MDTEAMD") Is Nothing AndAlso Not String.IsNullOrEmpty(p_oValues.Item("MDTEAMD").ToString) Then

            ' Same offset rules as above: for example, -2 gives the two previous days plus today.
            p_inToday = CInt(p_oValues.Item("MDTEAMD"))

            If Dsn_FiType = 2 Then

                If p_inToday < 0 Then
                    p_strConstraint.Append(" AND trunc(MDTEHST.DATE_TIME_CREA) ")
                    p_strConstraint.Append(" <= trunc(SYSDATE)")

                    p_strConstraint.Append(" AND trunc(MDTEHST.DATE_TIME_CREA) ")
                    p_strConstraint.Append(" >= trunc(SYSDATE) - ")
                    p_strConstraint.Append(Math.Abs(p_inToday))
                ElseIf p_inToday > 0 Then
                    p_strConstraint.Append(" AND trunc(MDTEHST.DATE_TIME_CREA) ")
                    p_strConstraint.Append(" >= trunc(SYSDATE)")

                    p_strConstraint.Append(" AND trunc(MDTEHST.DATE_TIME_CREA) ")
                    p_strConstraint.Append(" <= trunc(SYSDATE) + ")
                    p_strConstraint.Append(Math.Abs(p_inToday))
                ElseIf p_inToday = 0 Then
                    p_strConstraint.Append(" AND trunc(MDTEHST.DATE_TIME_CREA) ")
                    p_strConstraint.Append(" = trunc(SYSDATE)")
                End If

            ElseIf Dsn_FiType = 3 Then

                If p_inToday < 0 Then
                    p_strConstraint.Append(" AND cast(MDTEHST.DATE_TIME_CREA AS DATE) ")
                    p_strConstraint.Append(" <= CURRENT_DATE")

                    p_strConstraint.Append(" AND cast(MDTEHST.DATE_TIME_CREA AS DATE) ")
                    p_strConstraint.Append(" >= CURRENT_DATE - ")
                    p_strConstraint.Append(Math.Abs(p_inToday))
                ElseIf p_inToday > 0 Then
                    p_strConstraint.Append(" AND cast(MDTEHST.DATE_TIME_CREA AS DATE) ")
                    p_strConstraint.Append(" >= CURRENT_DATE")

                    p_strConstraint.Append(" AND cast(MDTEHST.DATE_TIME_CREA AS DATE) ")
                    p_strConstraint.Append(" <= CURRENT_DATE + ")
                    p_strConstraint.Append(Math.Abs(p_inToday))
                ElseIf p_inToday = 0 Then
                    p_strConstraint.Append(" AND cast(MDTEHST.DATE_TIME_CREA AS DATE) ")
                    p_strConstraint.Append(" = CURRENT_DATE")
                End If
            Else
                If p_inToday < 0 Then
                    p_strConstraint.Append(" AND CAST(FLOOR(CAST(MDTEHST.DATE_TIME_CREA AS float)) AS datetime) ")
                    p_strConstraint.Append(" <= CAST(FLOOR(CAST( getdate() AS float)) AS datetime)")

                    p_strConstraint.Append(" AND CAST(FLOOR(CAST(MDTEHST.DATE_TIME_CREA AS float)) AS datetime) ")
                    p_strConstraint.Append(" >= CAST(FLOOR(CAST( getdate() AS float)) AS datetime) - ")
                    p_strConstraint.Append(Math.Abs(p_inToday))
                ElseIf p_inToday > 0 Then
                    p_strConstraint.Append(" AND CAST(FLOOR(CAST(MDTEHST.DATE_TIME_CREA AS float)) AS datetime) ")
                    p_strConstraint.Append(" >= CAST(FLOOR(CAST( getdate() AS float)) AS datetime)")

                    p_strConstraint.Append(" AND CAST(FLOOR(CAST(MDTEHST.DATE_TIME_CREA AS float)) AS datetime) ")
                    p_strConstraint.Append(" <= CAST(FLOOR(CAST( getdate() AS float)) AS datetime) + ")
                    p_strConstraint.Append(Math.Abs(p_inToday))
                ElseIf p_inToday = 0 Then
                    p_strConstraint.Append(" AND CAST(FLOOR(CAST(MDTEHST.DATE_TIME_CREA AS float)) AS datetime) ")
                    p_strConstraint.Append(" = CAST(FLOOR(CAST( getdate() AS float)) AS datetime)")
                End If
            End If

        End If
    End Sub


    'Get the elements in the field statment used by the two reporting DTS MTECMANDATS and MANDAT
    'from the format 1000 Mi parralèle et 1000 Mi et XU
    'p_strMdteFormat The mandate format 4 or 5 from the MDTE Table in Mi Parallele the format is call by a value 4
    'p_strMdteType	The extraction to be done is it the table MTECMANDATS (MTECMANDATS) or the MANDAT Table (MANDAT)
    Private Sub m_GetSqlElmntForMdteExternFile(ByRef p_strField As StringBuilder, p_strMdteFormat As String, p_strMdteType As String, ByRef p_strTab As String, ByRef p_strWhere As String)
        ' Every RaiseComException below sits inside this Try, so an unknown format or type is
        ' caught here and raised again with the [9018] prefix.
        Try
            ' Format 4 and format 5 each have their own column set. Within each, MTECMANDATS reads
            ' the MDTMASTER table and MANDAT reads the MANDAT table, both under the alias MDTE.
            ' The comparisons are case-sensitive.
            If String.Compare(p_strMdteFormat, "4") = 0 Then
                If String.Compare(p_strMdteType, "MTECMANDATS") = 0 Then
                    ' PAYEUR_IBANACCT is built with ODBC concat escapes, in this order: bank
                    ' country, then the result of CALCULCLEIBAN on country and RIB, then the RIB
                    ' itself.
                    p_strField.Append("MDTE.REFERENCE,MDTE.DATE_SIGN,MDTE.PAYEUR,MDTE.PAYE,MDTE.RECURRENCE,{fn concat ({fn concat (BENEF.BENEF_BANK_COUNTRY,")
                    ' With Dsn_FiType 1, the function is called with the dbo. schema prefix, which
                    ' SQL Server requires for scalar user functions; other types call it
                    ' unqualified.
                    p_strField.Append(If(Dsn_FiType = 1, "dbo.", ""))
                    ' MDTETYPE is 1 when the joined history derived table found a row and 0
                    ' otherwise. REFHST and ICSHST look up that history row's reference and ICS
                    ' identifier, and they are NULL when no row was found.
                    p_strField.Append("CALCULCLEIBAN(BENEF.BENEF_BANK_COUNTRY,BENEF.BENEF_RIB))},BENEF.BENEF_RIB)} AS PAYEUR_IBANACCT,ICS.COUNTRY,ICS.KEYCTRL,ICS.CODE,ICS.IDCREAN,CASE WHEN MDTEHST.IDMANDATHST IS NULL THEN 0 ELSE 1 END AS MDTETYPE,(SELECT MDTMASTERHST.REFERENCE FROM MDTMASTERHST WHERE MDTMASTERHST.IDMANDATHST = MDTEHST.IDMANDATHST) AS REFHST,(SELECT {fn concat({fn concat({fn concat(ICS.COUNTRY,ICS.KEYCTRL)},ICS.CODE)},ICS.IDCREAN)} FROM ICS,MDTMASTERHST WHERE ICS.IDICS = MDTMASTERHST.IDICS AND MDTMASTERHST.IDMANDATHST = MDTEHST.IDMANDATHST) AS ICSHST,MDTE.IDMANDAT")
                    ' For each mandate, the derived table keeps the highest IDMANDATHST among rows
                    ' with ID_ACTION 1, 2, 15 or 16 and STATUS 0 or 3. The LEFT OUTER JOIN keeps
                    ' mandates that have no such row.
                    p_strTab = "ICS,BENEF,MDTMASTER MDTE LEFT OUTER JOIN (SELECT MAX(MDTMASTERHST.IDMANDATHST) AS IDMANDATHST,IDMANDAT FROM MDTMASTERHST WHERE MDTMASTERHST.ID_ACTION IN (1,2,15,16) AND MDTMASTERHST.STATUS IN (0,3) GROUP BY IDMANDAT) MDTEHST ON MDTEHST.IDMANDAT = MDTE.IDMANDAT  "
                    ' Doubling single quotes keeps Entity_Name inside the string literal. The
                    ' clause limits rows to that VPNAME and joins the payer to BENEF by name and
                    ' VPNAME.
                    p_strWhere = "MDTE.IDICS = ICS.IDICS AND MDTE.PAYEUR = BENEF.BENEF_NAME AND MDTE.VPNAME = BENEF.VPNAME AND MDTE.VPNAME = '" & Replace(Entity_Name, "'", "''") & "'"
                ElseIf String.Compare(p_strMdteType, "MANDAT") = 0 Then
                    p_strField.Append("MDTE.REFERENCE,MDTE.DATE_SIGN,MDTE.PAYEUR,MDTE.PAYE,MDTE.RECURRENCE,{fn concat ({fn concat (BENEF.BENEF_BANK_COUNTRY,")
                    p_strField.Append(If(Dsn_FiType = 1, "dbo.", ""))
                    ' The MANDAT table keeps the creditor identifier in one column, so substring
                    ' splits it into the COUNTRY, KEYCTRL, CODE and IDCREAN columns that the
                    ' MTECMANDATS variant reads from ICS. The splits are characters 1–2, 3–4, 5–7,
                    ' and up to 28 characters from position 8.
                    p_strField.Append("CALCULCLEIBAN(BENEF.BENEF_BANK_COUNTRY,BENEF.BENEF_RIB))},BENEF.BENEF_RIB)} AS PAYEUR_IBANACCT,{fn substring(MDTE.IDCREAN,1,2)} AS COUNTRY,{fn substring(MDTE.IDCREAN,3,2)} AS KEYCTRL,{fn substring(MDTE.IDCREAN,5,3)} AS CODE,{fn substring(MDTE.IDCREAN,8,28)} AS IDCREAN,CASE WHEN MDTEHST.IDMANDATHST IS NULL THEN 0 ELSE 1 END AS MDTETYPE,(SELECT MANDATHST.REFERENCE FROM MANDATHST WHERE MANDATHST.IDMANDATHST = MDTEHST.IDMANDATHST) AS REFHST,(SELECT MANDATHST.IDCREAN FROM MANDATHST WHERE MANDATHST.IDMANDATHST = MDTEHST.IDMANDATHST) AS ICSHST,MDTE.IDMANDAT")
                    ' Same latest-history join as the MTECMANDATS case, but MANDATHST uses the
                    ' IDACTION column and only actions 1 and 2 qualify.
                    p_strTab = "BENEF,MANDAT MDTE LEFT OUTER JOIN (SELECT MAX(MANDATHST.IDMANDATHST) AS IDMANDATHST,IDMANDAT FROM MANDATHST WHERE MANDATHST.IDACTION IN (1,2) AND MANDATHST.STATUS IN (0,3) GROUP BY IDMANDAT) MDTEHST ON MDTEHST.IDMANDAT = MDTE.IDMANDAT  "
                    p_strWhere = "MDTE.PAYEUR = BENEF.BENEF_NAME AND MDTE.VPNAME = BENEF.VPNAME AND MDTE.VPNAME = '" & Replace(Entity_Name, "'", "''") & "'"
                Else
                    RaiseComException("Unknown Type")
                End If

            ElseIf String.Compare(p_strMdteFormat, "5") = 0 Then
                If String.Compare(p_strMdteType, "MTECMANDATS") = 0 Then
                    ' Format 5 adds status, contract and currency columns and takes REFHST
                    ' directly from the joined history row.
                    p_strField.Append("MDTE.REFERENCE,MDTE.CNT_NUM_ID,MDTE.DATE_SIGN,MDTE.DATE_SIGN_WHERE,MDTE.PAYEUR,MDTE.PAYE,MDTE.STATUS,MDTE.RECURRENCE,MDTE.CNT_DESC,{fn concat ({fn concat (BENEF.BENEF_BANK_COUNTRY,")
                    p_strField.Append(If(Dsn_FiType = 1, "dbo.", ""))
                    p_strField.Append("CALCULCLEIBAN(BENEF.BENEF_BANK_COUNTRY,BENEF.BENEF_RIB))},BENEF.BENEF_RIB)} AS PAYEUR_IBANACCT,BENEF.DEVISE_ACCT,MDTEHST.REFERENCE AS REFHST")
                    ' Here the derived table joins back to MDTMASTERHST on the maximum
                    ' IDMANDATHST, so MDTEHST exposes the whole history row and not only its id.
                    p_strTab = "BENEF,MDTMASTER MDTE LEFT OUTER JOIN (SELECT MDTMASTERHST.* FROM MDTMASTERHST,(SELECT MAX(MDTMASTERHST.IDMANDATHST) AS IDMANDATHST,IDMANDAT FROM MDTMASTERHST WHERE MDTMASTERHST.ID_ACTION IN (1,2,15,16) AND MDTMASTERHST.STATUS IN (0,3) GROUP BY IDMANDAT) TAB WHERE MDTMASTERHST.IDMANDATHST = TAB.IDMANDATHST) MDTEHST ON MDTEHST.IDMANDAT = MDTE.IDMANDAT "
                    p_strWhere = "MDTE.PAYEUR = BENEF.BENEF_NAME AND MDTE.VPNAME = BENEF.VPNAME AND MDTE.VPNAME = '" & Replace(Entity_Name, "'", "''") & "'"
                ElseIf String.Compare(p_strMdteType, "MANDAT") = 0 Then
                    ' Empty-string columns fill the positions of the contract fields that MANDAT
                    ' does not have, so both format 5 variants return the same columns in the same
                    ' order.
                    p_strField.Append("MDTE.REFERENCE,'' AS CNT_NUM_ID,MDTE.DATE_SIGN,'' AS DATE_SIGN_WHERE,MDTE.PAYEUR,MDTE.PAYE,MDTE.STATUS,MDTE.RECURRENCE,'' AS CNT_DESC,{fn concat ({fn concat (BENEF.BENEF_BANK_COUNTRY,")
                    p_strField.Append(If(Dsn_FiType = 1, "dbo.", ""))
                    p_strField.Append("CALCULCLEIBAN(BENEF.BENEF_BANK_COUNTRY,BENEF.BENEF_RIB))},BENEF.BENEF_RIB)} AS PAYEUR_IBANACCT,BENEF.DEVISE_ACCT,MDTEHST.REFERENCE AS REFHST")
                    p_strTab = "BENEF,MANDAT MDTE LEFT OUTER JOIN (SELECT MANDATHST.* FROM MANDATHST,(SELECT MAX(MANDATHST.IDMANDATHST) AS IDMANDATHST,IDMANDAT FROM MANDATHST WHERE MANDATHST.IDACTION IN (1,2) AND MANDATHST.STATUS IN (0,3) GROUP BY IDMANDAT) TAB WHERE MANDATHST.IDMANDATHST = TAB.IDMANDATHST) MDTEHST ON MDTEHST.IDMANDAT = MDTE.IDMANDAT "
                    p_strWhere = "MDTE.PAYEUR = BENEF.BENEF_NAME AND MDTE.VPNAME = BENEF.VPNAME AND MDTE.VPNAME = '" & Replace(Entity_Name, "'", "''") & "'"
                Else
                    RaiseComException("Unknown Type")
                End If
            Else
                RaiseComException("Unknown Format")
            End If
        Catch ex As Exception
            ' WriteStackTrace is False only for the first error reported. That error carries the
            ' stack trace inside an HTML comment marker, and the flag is then set, so later
            ' handlers, including outer ones that catch this exception again, send the message
            ' alone.
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[9018]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[9018]" & ex.Message)
            End If
        End Try
    End Sub


    'Get the elements in the field statment used by the reporting DTS Virement Telespaiement (VTS), Virement Domicile (VDOM),
    'Virement International (VINT),Virement Commercial (VCOM),Remise de chequier (CHK) ,Prelevement (PREL)
    'from the format 1000 Mi parralèle et 1000 Mi et XU
    'p_strTypeTrans The transaction type concern by the extraction.
    'Return a return code: 1 for VTS, 2 for VDOM, 3 for VINT, 4 for VCOM, 5 for CHK and 6 for PREL
    'The extraction can be called with the code letters of the transaction type, prefixed by R for the grouped remittances
    Private Function m_GetSqlElmntForXuFile(ByRef p_strField As StringBuilder, p_strTypeTrans As String, ByRef p_strTab As String, ByRef p_strGroupBy As String, ByRef p_strWhere As String) As String
        ' Maps each transaction code, and its R-prefixed grouped form, to the same VIR_TYPE digit.
        ' The Hashtable is rebuilt on every call and released in Finally.
        Dim h_ht As Hashtable = New Hashtable(12)
        Dim p_strRetCode As String = ""
        Try
            h_ht.Add("VTS", "1")
            h_ht.Add("RVTS", "1")
            h_ht.Add("VDOM", "2")
            h_ht.Add("RVDOM", "2")
            h_ht.Add("VINT", "3")
            h_ht.Add("RVINT", "3")
            h_ht.Add("VCOM", "4")
            h_ht.Add("RVCOM", "4")
            h_ht.Add("CHK", "5")
            h_ht.Add("RCHK", "5")
            h_ht.Add("PREL", "6")
            h_ht.Add("RPREL", "6")

            ' Plain codes select one row per transfer, with no grouping.
            If String.Compare(p_strTypeTrans, "VTS") = 0 OrElse String.Compare(p_strTypeTrans, "VDOM") = 0 OrElse String.Compare(p_strTypeTrans, "VINT") = 0 OrElse String.Compare(p_strTypeTrans, "VCOM") = 0 OrElse String.Compare(p_strTypeTrans, "CHK") = 0 OrElse String.Compare(p_strTypeTrans, "PREL") = 0 Then
                p_strField.Append("VIR.ACCT_FROM,VIR.IDCAT,VIR.AMOUNT,VIR.CURRENCY_AMOUNT,VIR.OP_DATE,VIR.IDTRSVIR,VIR.REFERENCE")
                p_strTab = "VIR,CPTE,CAT_TRANS_PAY"
                p_strGroupBy = ""
                ' The VIR_TYPE value comes from the map rather than from the caller's text, so
                ' only the digits 1 to 6 are placed in the SQL.
                p_strWhere = "VIR.VIR_TYPE=" & h_ht.Item(p_strTypeTrans).ToString & " AND VIR.ACCT_FROM=CPTE.COMPTE"
            ElseIf String.Compare(p_strTypeTrans, "RVTS") = 0 OrElse String.Compare(p_strTypeTrans, "RVDOM") = 0 OrElse String.Compare(p_strTypeTrans, "RVINT") = 0 OrElse String.Compare(p_strTypeTrans, "RVCOM") = 0 OrElse String.Compare(p_strTypeTrans, "RCHK") = 0 OrElse String.Compare(p_strTypeTrans, "RPREL") = 0 Then
                ' R-prefixed codes return one row per remittance, with VIR.AMOUNT summed across
                ' that remittance's transfers.
                p_strField.Append("VIR.IDPROFIL,VIR.ACCT_FROM,VIR.IDCAT,VIR.CURRENCY_AMOUNT,VIR.OP_DATE,REMISE.IDREMISE,REMISE.LIB_REMISE,SUM(VIR.AMOUNT) As AMOUNT")
                p_strTab = "VIR,CPTE,CAT_TRANS_PAY,REMISE"
                ' The GROUP BY lists every non-aggregated field above, so any field added to
                ' p_strField in this branch must also be added here.
                p_strGroupBy = " GROUP BY VIR.IDPROFIL,VIR.ACCT_FROM,VIR.IDCAT,VIR.CURRENCY_AMOUNT,VIR.OP_DATE,REMISE.IDREMISE,REMISE.LIB_REMISE"
                ' Example: RVINT gives "VIR.IDREMISE = REMISE.IDREMISE AND VIR.VIR_TYPE =3 AND
                ' VIR.ACCT_FROM=CPTE.COMPTE".
                p_strWhere = "VIR.IDREMISE = REMISE.IDREMISE AND VIR.VIR_TYPE =" & h_ht.Item(p_strTypeTrans).ToString & " AND VIR.ACCT_FROM=CPTE.COMPTE"

            Else
                ' An unknown or differently cased code, such as "vts", ends up here inside the
                ' Try, so it comes back with the [9017] prefix.
                RaiseComException("Transaction Type Unknown")
            End If

            ' The returned code is the same digit used for VIR_TYPE, for example "5" for both CHK
            ' and RCHK.
            p_strRetCode = h_ht.Item(p_strTypeTrans).ToString
        Catch ex As Exception
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[9017]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[9017]" & ex.Message)
            End If
        Finally
            h_ht = Nothing
        End Try
        ' p_strRetCode starts empty and is set only after the code has matched one of the two
        ' accepted groups.
        Return p_strRetCode
    End Function

#End Region

End Class
