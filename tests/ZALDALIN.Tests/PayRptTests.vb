Imports Xunit

''' <summary>PAYRPT.GetChartData as a COM client calls it: transfers of the last twelve months per category and month.</summary>
Public Class PayRptTests

    <Fact>
    Public Sub GetChartData_CountsAndSumsTheTransfersPerCategoryAndMonthInTheReferenceCurrency()
        TestEnv.Sql("INSERT INTO CAT_TRANS_PAY (TYPETRANS, VPNAME, LIBELLE) VALUES (1, 'ZTRPT', 'Suppliers')")
        Dim l_iCat As Integer = CInt(TestEnv.Scalar("SELECT IDCAT FROM CAT_TRANS_PAY WHERE VPNAME = 'ZTRPT'"))
        TestEnv.Sql("INSERT INTO COURS_DEVISE_WEB (DEVISE, VPNAME, COURS) VALUES ('USD', 'ZTRPT', 1.5)")
        ' this month: 100 EUR and 150 USD (100 EUR); last month: 40 EUR; fourteen months ago: left out
        For Each l_arrVir As Object() In New Object()() {New Object() {100, "EUR", 0}, New Object() {150, "USD", 0}, New Object() {40, "EUR", -1}, New Object() {999, "EUR", -14}}
            TestEnv.Sql("INSERT INTO VIR (VPNAME, IDCAT, AMOUNT, CURRENCY_AMOUNT, OP_DATE) VALUES ('ZTRPT', ?, ?, ?, ADD_MONTHS(SYSDATE, ?))", l_iCat, l_arrVir(0), l_arrVir(1), l_arrVir(2))
        Next
        Dim l_dtNow As Date = Date.Today, l_dtLast As Date = Date.Today.AddMonths(-1)

        Dim l_strChart As String = Facades.Facade("ZALDALIN.PAYRPT", "ZTRPT").GetChartData("CHART1", "EUR")

        Assert.StartsWith("<chart1><devref>EUR</devref><lstmonth><r i=""0""><m>" & l_dtNow.Month & "</m><y>" & l_dtNow.Year & "</y></r><r i=""1""><m>" & l_dtLast.Month & "</m>", l_strChart)
        Assert.Matches("</lstmonth><data><row month=""" & l_dtLast.Month & """ year=""" & l_dtLast.Year & """><nbtrs>1</nbtrs><sumtrs>40(\.0*)?</sumtrs><label><!\[CDATA\[Suppliers\]\]></label></row>" &
                       "<row month=""" & l_dtNow.Month & """ year=""" & l_dtNow.Year & """><nbtrs>2</nbtrs><sumtrs>200(\.0*)?</sumtrs><label><!\[CDATA\[Suppliers\]\]></label></row></data></chart1>$", l_strChart)
    End Sub

End Class
