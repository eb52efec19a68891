Imports Xunit

''' <summary>
''' The banking and date rules of the COM object ZALDALIN.TOOLS (_TOOLS).
''' </summary>
Public Class ToolsTests

    <Fact>
    Public Sub IBANKey_GivesTheCheckDigitsOfAnAccount()
        Dim l_oTools As New ZALDALIN.TOOLS()

        ' FR76 3000 6000 0112 3456 7890 189 ; DE89 3704 0044 0532 0130 00, the country read from the BIC.
        Assert.Equal("76", l_oTools.IBANKey("30006000011234567890189", "FR", "", ""))
        Assert.Equal("89", l_oTools.IBANKey("370400440532013000", "", "COBADEFFXXX", ""))
    End Sub

    <Fact>
    Public Sub IsDomesticPay_FollowsTheCountryRules()
        Dim l_oTools As New ZALDALIN.TOOLS()

        Assert.True(l_oTools.IsDomesticPay("FR", "FR", ""))
        Assert.True(l_oTools.IsDomesticPay("FR", "MC", "FR,MC,GP;BE,LU"))
        Assert.False(l_oTools.IsDomesticPay("FR", "DE", "FR,MC,GP;BE,LU"))
    End Sub

    <Fact>
    Public Sub IsBicCodeMandatory_ReadsTheProfileControl()
        Dim l_oTools As New ZALDALIN.TOOLS()

        Assert.True(l_oTools.IsBicCodeMandatory(1, "DEBTOR"))
        Assert.False(l_oTools.IsBicCodeMandatory(1, "ENTITY"))
        Assert.False(l_oTools.IsBicCodeMandatory(0, "DEBTOR"))
    End Sub

    <Fact>
    Public Sub GetDateForReport_WritesTheDateOfTheLocale()
        Dim l_oTools As New ZALDALIN.TOOLS()
        Dim l_dt As New Date(2024, 3, 5, 14, 7, 9)

        Assert.Equal("05/03/2024", l_oTools.GetDateForReport(l_dt, 1036))
        Assert.Equal("3/5/2024 2:07:09 PM", l_oTools.GetDateForReport(l_dt, 1033, True))
    End Sub

    <Fact>
    Public Sub GetWhereClauseForOp_LimitsPaymentOrdersToTheCategoriesOfTheCentralEntity()
        Dim l_oTools As New ZALDALIN.TOOLS()

        Assert.Equal("(CAT_TRANS_PAY.RESCP = 1 AND CAT_TRANS_PAY.VPNAME = 'CP1')", l_oTools.GetWhereClauseForOp("7", "CAT_TRANS_PAY", 1, "CP1", "ENT1"))
        Assert.Equal("(CAT_TRANS_PAY.VPNAME = 'ENT''1')", l_oTools.GetWhereClauseForOp("6", "CAT_TRANS_PAY", 0, "CP1", "ENT'1"))
    End Sub

End Class
