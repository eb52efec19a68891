Imports Xunit

''' <summary>
''' Recurrent transactions (ZALDALIN.RECURRENCE): the amount typed in the form is stored as a number and
''' shown with the decimals of its currency.
''' </summary>
Public Class RecurrenceTests

    Private Shared Function m_NewRecurrence(ByVal p_strCurrency As String) As String
        TestEnv.Sql("INSERT INTO VIR_RECCUR (VPNAME, VIR_TYPE, PAYE, ACCT_FROM, BENEF_NAME, REFERENCE, AMOUNT, CURRENCY_AMOUNT, REC_TYPE, REC_INTERVAL, REC_START_DATE, STOPVIR) " &
                    "VALUES ('ZTREC', 1, 'ZTREC', 'FR7630006000011234567890189', 'SUPPLIER1', ?, 1, ?, 1, 1, {ts '2024-01-05 00:00:00'}, 1)", "REF-" & p_strCurrency, p_strCurrency)
        Return TestEnv.Scalar("SELECT MAX(IDTRSVIRRECCUR) FROM VIR_RECCUR WHERE VPNAME = 'ZTREC' AND CURRENCY_AMOUNT = ?", p_strCurrency).ToString()
    End Function

    <Fact>
    Public Sub MdfVirRec_StoresTheTypedAmountThatDisplayEcheancierShowsInTheDecimalsOfItsCurrency()
        TestEnv.Sql("INSERT INTO ENTITE (VPNAME, NOM) VALUES ('ZTREC', 'Recurrence entity')")
        TestEnv.Sql("INSERT INTO BENEF (BENEF_NAME, VPNAME, BENEF_LABEL, BENEF_RIB) VALUES ('SUPPLIER1', 'ZTREC', 'Supplier one', 'DE89370400440532013000')")
        Dim l_strIdEur As String = m_NewRecurrence("EUR")
        Dim l_strIdKwd As String = m_NewRecurrence("KWD")
        Dim l_oRec As New ZALDALIN.RECURRENCE()
        l_oRec.DsnFi = TestEnv.Odbc
        l_oRec.DsnFiType = 2
        l_oRec.EntityName = "ZTREC"

        ' Comma as decimal separator with blanks between thousands, then point and commas.
        Dim l_oValues As Object = New ZALDALIN.REQUESTDATA()
        l_oValues.Add("AMOUNT", "1 234,5")
        l_oRec.MdfVirRec(l_strIdEur, "1", l_oValues)
        l_oValues = New ZALDALIN.REQUESTDATA()
        l_oValues.Add("AMOUNT", "1,234.5")
        l_oRec.MdfVirRec(l_strIdKwd, "1", l_oValues)

        Assert.Equal(1234.5D, CDec(TestEnv.Scalar("SELECT AMOUNT FROM VIR_RECCUR WHERE IDTRSVIRRECCUR = ?", CLng(l_strIdEur))))
        Assert.Contains("<amount><![CDATA[1234.50]]></amount><dev>EUR</dev>", l_oRec.DisplayEcheancier(l_strIdEur, "1"))
        Assert.Contains("<amount><![CDATA[1234.500]]></amount><dev>KWD</dev>", l_oRec.DisplayEcheancier(l_strIdKwd, "1"))
    End Sub

End Class
