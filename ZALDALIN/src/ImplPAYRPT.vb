' Builds the XML for the CHART1 payment chart: a list of the twelve most recent months, followed
' by per-category counts and reference-currency totals of VIR transfers grouped by month.
' ImplGetChartData opens an ADO connection to Dsn_Fi and writes the month list in memory. It then
' runs one aggregate query whose text depends on Dsn_FiType and turns each result row into a row
' element. Any other chart type produces an empty string. Failures free the recordset, command and
' connection and are raised as error 80000, with the stack trace only while WriteStackTrace has
' not yet been set.
Imports System
Imports ADODB
Imports DTSCOMMONPAY
Imports System.Text

Public Class ImplPAYRPT
       Inherits BASE

       Public Function ImplGetChartData(ByVal p_strType As String, ByVal p_strDevRef As String) As String

           Dim strBuildChart As System.Text.StringBuilder = New System.Text.StringBuilder("", 4096)
           Dim strBuildSQL As System.Text.StringBuilder = New System.Text.StringBuilder("", 1024)
           Dim oConnection As Connection = New ADODB.Connection()
           Dim oCommand As Command = New ADODB.Command()
           Dim rs As Recordset = Nothing
           ImplGetChartData = ""

           Try

               InitCommand(oCommand, True)
               oConnection.CursorLocation = CursorLocationEnum.adUseClient
               oConnection.Open(Dsn_Fi)

               InitConnection(oConnection)
               oCommand.ActiveConnection = oConnection

               ' String.Compare here is case-sensitive, so only the exact text CHART1 builds a
               ' chart; anything else leaves the builder empty.
               If String.Compare(p_strType, "CHART1") = 0 Then

                   strBuildChart.Append("<chart1>")
                   strBuildChart.Append("<devref>")
                   strBuildChart.Append(p_strDevRef)
                   strBuildChart.Append("</devref>")

                   ' A Nothing currency becomes an empty string, and each single quote is doubled
                   ' so the value can sit inside the N'...' literals; one apostrophe becomes two.
                   Dim strDevRefSql As String = If(p_strDevRef, "").Replace("'", "''")

                   Dim year = Today.Year
                   Dim month = Today.Month

                   strBuildChart.Append("<lstmonth>")

                   Dim iIdx As Integer = 0
                   ' Twelve entries walk backward from the current month: index 0 is this month,
                   ' and when month reaches 0 it wraps to 12 and the year drops by one, so
                   ' starting at month 2 of year Y the list reads 2 of Y, 1 of Y, 12 of Y-1, 11 of
                   ' Y-1 and so on.
                   While iIdx < 12

                       strBuildChart.Append("<r i=" & """")
                       strBuildChart.Append(iIdx)
                       strBuildChart.Append("""" & ">")

                       strBuildChart.Append("<m>")
                       strBuildChart.Append(month)
                       strBuildChart.Append("</m>")
                       strBuildChart.Append("<y>")
                       strBuildChart.Append(year)
                       strBuildChart.Append("</y>")

                       month = month - 1

                       If (month <= 0) Then
                           month = 12
                           year = year - 1
                       End If

                       strBuildChart.Append("</r>")

                       iIdx = iIdx + 1
                   End While

                   strBuildChart.Append("</lstmonth>")

                   Dim arrayData As Array
                   ' Dsn_FiType 2 selects the Oracle dialect and every other value gets the SQL
                   ' Server text; the two differ only in their date functions.
                   If Dsn_FiType = 2 Then

                       ' Oracle
                       strBuildSQL.Append("SELECT count(*) AS CNT,sum(CASE")
                       ' The CASE converts each amount: with no rate row, a transfer already in
                       ' the reference currency counts at face value, and any other currency adds
                       ' 0 while still being counted in CNT; with a rate, the amount is divided by
                       ' COURS.
                       strBuildSQL.Append("		 	WHEN COURS_DEVISE_WEB.COURS IS NULL AND VIR.CURRENCY_AMOUNT = N'")
                       strBuildSQL.Append(strDevRefSql)
                       strBuildSQL.Append("' THEN VIR.AMOUNT")
                       strBuildSQL.Append("			WHEN COURS_DEVISE_WEB.COURS IS NULL AND VIR.CURRENCY_AMOUNT <> N'")
                       strBuildSQL.Append(strDevRefSql)
                       strBuildSQL.Append("' THEN 0")
                       strBuildSQL.Append("		 	ELSE VIR.AMOUNT / COURS_DEVISE_WEB.COURS")
                       strBuildSQL.Append(" END) AS TOTAL,VIR.IDCAT,CAT_TRANS_PAY.LIBELLE,EXTRACT(MONTH FROM VIR.OP_DATE),EXTRACT(YEAR FROM VIR.OP_DATE)")
                       strBuildSQL.Append(" FROM CAT_TRANS_PAY,VIR")
                       ' The rate join is a left outer join restricted to this entity, so
                       ' transfers without a rate row stay in the result instead of dropping out.
                       strBuildSQL.Append(" LEFT OUTER JOIN COURS_DEVISE_WEB ON COURS_DEVISE_WEB.DEVISE = VIR.CURRENCY_AMOUNT AND COURS_DEVISE_WEB.VPNAME = '")
                       strBuildSQL.Append(Entity_Name)
                       strBuildSQL.Append("'")
                       strBuildSQL.Append(" WHERE VIR.IDCAT = CAT_TRANS_PAY.IDCAT")
                       strBuildSQL.Append(" AND VIR.VPNAME='")
                       strBuildSQL.Append(Entity_Name)
                       strBuildSQL.Append("'")

                       ' Dates compare as YYYY/MM strings, which sort in calendar order, so whole
                       ' months are included at both ends, from the month twelve months before
                       ' SYSDATE through the current month.
                       strBuildSQL.Append(" AND to_char(VIR.OP_DATE,'YYYY/MM') <=  to_char(SYSDATE,'YYYY/MM') AND to_char(VIR.OP_DATE,'YYYY/MM') >= to_char(add_months(SYSDATE,-12),'YYYY/MM')")
                       strBuildSQL.Append(" GROUP BY VIR.IDCAT,CAT_TRANS_PAY.LIBELLE,EXTRACT(MONTH FROM VIR.OP_DATE),EXTRACT(YEAR FROM VIR.OP_DATE)")
                       strBuildSQL.Append(" ORDER BY EXTRACT(YEAR FROM VIR.OP_DATE) ASC, EXTRACT(MONTH FROM VIR.OP_DATE) ASC")
                   Else

                       ' SQL Server
                       strBuildSQL.Append(" SELECT count(*) AS CNT,sum(CASE")
                       strBuildSQL.Append("		 	WHEN COURS_DEVISE_WEB.COURS IS NULL AND VIR.CURRENCY_AMOUNT = N'")
                       strBuildSQL.Append(strDevRefSql)
                       strBuildSQL.Append("' THEN VIR.AMOUNT")
                       strBuildSQL.Append("			WHEN COURS_DEVISE_WEB.COURS IS NULL AND VIR.CURRENCY_AMOUNT <> N'")
                       strBuildSQL.Append(strDevRefSql)
                       strBuildSQL.Append("' THEN 0")
                       strBuildSQL.Append("		 	ELSE VIR.AMOUNT / COURS_DEVISE_WEB.COURS")
                       strBuildSQL.Append(" END) AS TOTAL,VIR.IDCAT,CAT_TRANS_PAY.LIBELLE,MONTH(VIR.OP_DATE),YEAR(VIR.OP_DATE)")
                       strBuildSQL.Append(" FROM CAT_TRANS_PAY,VIR")
                       strBuildSQL.Append(" LEFT OUTER JOIN COURS_DEVISE_WEB ON COURS_DEVISE_WEB.DEVISE = VIR.CURRENCY_AMOUNT AND COURS_DEVISE_WEB.VPNAME = '")
                       strBuildSQL.Append(Entity_Name)
                       strBuildSQL.Append("'")
                       strBuildSQL.Append(" WHERE VIR.IDCAT = CAT_TRANS_PAY.IDCAT")
                       strBuildSQL.Append(" AND VIR.VPNAME='")
                       strBuildSQL.Append(Entity_Name)
                       strBuildSQL.Append("'")

                       ' Style 112 yields yyyymmdd and VARCHAR(6) keeps yyyymm, giving the same
                       ' whole-month comparison as the Oracle branch.
                       strBuildSQL.Append(" AND CONVERT(VARCHAR(6),VIR.OP_DATE,112) <=  CONVERT(VARCHAR(6),GETDATE(),112) AND CONVERT(VARCHAR(6),VIR.OP_DATE,112) >= CONVERT(VARCHAR(6),DATEADD(month,-12,GETDATE()),112)")
                       ' Grouping by category and month yields one row per category per month,
                       ' ordered oldest first.
                       strBuildSQL.Append(" GROUP BY VIR.IDCAT,CAT_TRANS_PAY.LIBELLE,MONTH(VIR.OP_DATE),YEAR(VIR.OP_DATE)")
                       strBuildSQL.Append(" ORDER BY YEAR(VIR.OP_DATE) ASC,MONTH(VIR.OP_DATE) ASC")

                   End If

                   oCommand.CommandText = strBuildSQL.ToString()
                   strBuildSQL.Remove(0, strBuildSQL.Length)

                   rs = oCommand.Execute()

                   If (rs.EOF = False) Then

                       ' GetRows returns fields by rows, so dimension 1 counts rows; columns are 0
                       ' CNT, 1 TOTAL, 2 IDCAT, 3 LIBELLE, 4 month and 5 year, and IDCAT is not
                       ' written out.
                       arrayData = rs.GetRows()

                       ' The recordset is closed as soon as its rows are copied; the loop below
                       ' works on the array only.
                       rs.Close()
                       rs = Nothing
                       strBuildChart.Append("<data>")

                       Dim iRow As Integer = 0
                       While iRow <= arrayData.GetLength(1) - 1

                           strBuildChart.Append("<row month=""")
                           strBuildChart.Append(arrayData.GetValue(4, iRow).ToString())
                           strBuildChart.Append(""" year=""")
                           strBuildChart.Append(arrayData.GetValue(5, iRow).ToString())
                           strBuildChart.Append(""">")

                           strBuildChart.Append("<nbtrs>")
                           strBuildChart.Append(arrayData.GetValue(0, iRow).ToString())
                           strBuildChart.Append("</nbtrs>")

                           strBuildChart.Append("<sumtrs>")
                           ' The total is passed through AmountToSql before output rather than
                           ' written with the default number format.
                           strBuildChart.Append(MyBase.AmountToSql(arrayData.GetValue(1, iRow).ToString()))
                           strBuildChart.Append("</sumtrs>")

                           ' The category label goes in a CDATA section so markup characters in it
                           ' need no escaping.
                           strBuildChart.Append("<label><![CDATA[")
                           strBuildChart.Append(arrayData.GetValue(3, iRow).ToString())
                           strBuildChart.Append("]]></label>")

                           strBuildChart.Append("</row>")
                           iRow = iRow + 1
                       End While

                       strBuildChart.Append("</data>")
                   Else
                       ' With no matching rows, the data element is omitted entirely, leaving only
                       ' devref and the month list.
                       rs = Nothing
                   End If

                   strBuildChart.Append("</chart1>")
               End If

               oCommand = Nothing
               oConnection.Close()
               oConnection = Nothing

               ImplGetChartData = strBuildChart.ToString()

           Catch e As System.Exception

               FreeDbContext(rs, oCommand, oConnection, 0)
               If Not WriteStackTrace Then
                   WriteStackTrace = True
                   RaiseComException("[80000]" & e.Message & "<!--" & e.StackTrace & "-->")
               Else
                   RaiseComException("[80000]" & e.Message)
               End If

           Finally
               strBuildSQL = Nothing
               strBuildChart = Nothing
           End Try

       End Function

End Class
