Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Globalization
Imports System.IO
Imports System.Numerics
Imports System.Runtime.InteropServices
Imports ADODB

''' <summary>
''' TOOLS: amounts, dates, and the banking checks (countries, currencies, IBAN, BIC, SEPA zone).
''' </summary>
Partial Public Class TOOLS

#Region "Referentiels"
    ' Devise nationale par pays (pays hors liste : pas de devise connue):
    Private Shared ReadOnly m_strCountryCurrency As String =
        "AD:EUR;AT:EUR;BE:EUR;CY:EUR;DE:EUR;EE:EUR;ES:EUR;FI:EUR;FR:EUR;GF:EUR;GP:EUR;GR:EUR;HR:EUR;IE:EUR;IT:EUR;LT:EUR;LU:EUR;LV:EUR;MC:EUR;ME:EUR;MQ:EUR;MT:EUR;NL:EUR;PM:EUR;PT:EUR;RE:EUR;SI:EUR;SK:EUR;SM:EUR;VA:EUR;XK:EUR;YT:EUR;BL:EUR;MF:EUR;AX:EUR;" &
        "AE:AED;AU:AUD;BG:BGN;BR:BRL;CA:CAD;CH:CHF;LI:CHF;CN:CNY;CZ:CZK;DK:DKK;FO:DKK;GL:DKK;DZ:DZD;GB:GBP;GG:GBP;IM:GBP;JE:GBP;HK:HKD;HU:HUF;IL:ILS;IN:INR;IS:ISK;JP:JPY;KR:KRW;MA:MAD;MX:MXN;NO:NOK;NZ:NZD;PL:PLN;RO:RON;RS:RSD;RU:RUB;SA:SAR;SE:SEK;SG:SGD;TN:TND;TR:TRY;US:USD;ZA:ZAR;" &
        "BJ:XOF;BF:XOF;CI:XOF;GW:XOF;ML:XOF;NE:XOF;SN:XOF;TG:XOF;CM:XAF;CF:XAF;TD:XAF;CG:XAF;GQ:XAF;GA:XAF;NC:XPF;PF:XPF;WF:XPF"

    ' Zone SEPA:
    Private Shared ReadOnly m_arrSEPAZone As String() = {"AD", "AT", "AX", "BE", "BG", "BL", "CH", "CY", "CZ", "DE", "DK", "EE", "ES", "FI", "FR", "GB", "GF", "GG", "GI", "GP", "GR", "HR", "HU", "IE", "IM", "IS", "IT", "JE", "LI", "LT", "LU", "LV", "MC", "MF", "MQ", "MT", "NL", "NO", "PL", "PM", "PT", "RE", "RO", "SE", "SI", "SK", "SM", "VA", "YT"}

    ' Longueur de l'IBAN par pays:
    Private Shared ReadOnly m_strIbanLengths As String =
        "AD:24;AE:23;AL:28;AT:20;AZ:28;BA:20;BE:16;BG:22;BH:22;BR:29;BY:28;CH:21;CR:22;CY:28;CZ:24;DE:22;DK:18;DO:28;EE:20;EG:29;ES:24;FI:18;FO:18;FR:27;GB:22;GE:22;GI:23;GL:18;GR:27;GT:28;HR:21;HU:28;IE:22;IL:23;IQ:23;IS:26;IT:27;JO:30;KW:30;KZ:20;" &
        "LB:28;LC:32;LI:21;LT:20;LU:20;LV:21;MC:27;MD:24;ME:22;MK:19;MR:27;MT:31;MU:30;NL:18;NO:15;PK:24;PL:28;PS:29;PT:25;QA:29;RO:24;RS:22;SA:24;SC:31;SE:24;SI:19;SK:24;SM:27;ST:25;SV:28;TL:23;TN:24;TR:26;UA:29;VA:22;VG:24;XK:20;" &
        "GF:27;GP:27;MQ:27;RE:27;PM:27;YT:27;BL:27;MF:27;NC:27;PF:27;WF:27;TF:27"

    ' Position (base 0 dans l'IBAN) et longueur de l'identifiant de banque:
    Private Shared ReadOnly m_strIbanBankId As String =
        "AT:4,5;BE:4,3;CH:4,5;CZ:4,4;DE:4,8;ES:4,4;FR:4,5;GB:4,4;IE:4,4;IT:5,5;LU:4,3;NL:4,4;PT:4,4;MC:4,5;PL:4,8;SE:4,3;DK:4,4;FI:4,3;NO:4,4;AD:4,4;SM:5,5;GR:4,3;SK:4,4;SI:4,5;HU:4,3;RO:4,4;BG:4,4;HR:4,7;LI:4,5;EE:4,2;LV:4,4;LT:4,5;MT:4,4;CY:4,3;IS:4,4"

    Private Shared Function m_GetMapValue(ByVal p_strMap As String, ByVal p_strKey As String) As String
        If String.IsNullOrEmpty(p_strKey) Then Return ""
        Dim l_strKey As String = p_strKey.Trim().ToUpperInvariant() & ":"
        Dim l_iPos As Integer = (";" & p_strMap).IndexOf(";" & l_strKey, StringComparison.Ordinal)
        If l_iPos < 0 Then Return ""
        Dim l_iStart As Integer = l_iPos + l_strKey.Length
        Dim l_iEnd As Integer = p_strMap.IndexOf(";"c, l_iStart)
        Return If(l_iEnd < 0, p_strMap.Substring(l_iStart), p_strMap.Substring(l_iStart, l_iEnd - l_iStart))
    End Function
#End Region

#Region "Montants"

    ''' <summary>
    ''' Amount text as a number. Both the point and the comma are taken as decimal separator (the
    ''' last one found), blanks and the other separator as grouping. "" or a text that is not a
    ''' number gives 0.
    ''' </summary>
    Public Function AmountToDbl(ByVal p_strAmount As String) As Double
        Dim l_decVal As Decimal
        If Decimal.TryParse(m_NormalizeAmount(p_strAmount), NumberStyles.Number, CultureInfo.InvariantCulture, l_decVal) Then
            Return CDbl(l_decVal)
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Amount text as an SQL numeric literal (point as decimal separator); NULL when it is not a
    ''' number.
    ''' </summary>
    Public Function AmountToSql(ByVal p_strAmount As String) As String
        Dim l_decVal As Decimal
        If Decimal.TryParse(m_NormalizeAmount(p_strAmount), NumberStyles.Number, CultureInfo.InvariantCulture, l_decVal) Then
            Return l_decVal.ToString(CultureInfo.InvariantCulture)
        End If
        Return "NULL"
    End Function

    Private Shared Function m_NormalizeAmount(ByVal p_strAmount As String) As String
        Dim l_str As String = If(p_strAmount, "").Trim().Replace(" ", "").Replace(ChrW(160), "")
        Dim l_iDot As Integer = l_str.LastIndexOf("."c)
        Dim l_iComma As Integer = l_str.LastIndexOf(","c)
        If l_iComma > l_iDot Then
            l_str = l_str.Replace(".", "").Replace(","c, "."c)
        Else
            l_str = l_str.Replace(",", "")
        End If
        Return l_str
    End Function

    ''' <summary>
    ''' Amount with the number of decimals of its ISO currency (2 for an unknown one), point as
    ''' decimal separator, no grouping (the shared currency list of DTSCOMMONPAY).
    ''' </summary>
    Public Function FormatISOAmount(ByVal p_strCurrency As String, ByVal p_dblAmount As Double) As String
        Return New DTSCOMMONPAY.SERVEROBRLib.Currency().FormatIsoAmount(p_strCurrency, p_dblAmount)
    End Function

    ''' <summary>
    ''' Turns p_strValue into the SQL literal of its column type: STRING quoted (N'...'), INTEGER
    ''' as is (NULL when empty), DATE / DATETIME as an ODBC timestamp escape; a value that already
    ''' is an ODBC escape ({fn ...}, {ts ...}, {d ...}) is left as it is.
    ''' </summary>
    Public Sub FormatValue(ByRef p_strValue As String, ByVal p_strType As String)
        Dim l_strVal As String = If(p_strValue, "")

        Select Case If(p_strType, "").ToUpperInvariant()
            Case "INTEGER"
                p_strValue = If(l_strVal.Trim() = "", "NULL", AmountToSql(l_strVal))
            Case "DATE", "DATETIME"
                If l_strVal.Trim() = "" Then
                    p_strValue = "NULL"
                ElseIf l_strVal.TrimStart().StartsWith("{") Then
                    p_strValue = l_strVal
                Else
                    p_strValue = "{ts '" & CStrToDate(l_strVal, 1033, "/"c).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & "'}"
                End If
            Case Else
                p_strValue = "N'" & l_strVal.Replace("'", "''") & "'"
        End Select
    End Sub
#End Region

#Region "Dates"

    ''' <summary>
    ''' Date text in the order the library writes the dates of the locale p_iLocale (month first for 1033
    ''' en-US, day first for any other: 1036 fr-FR, the invariant culture ...), parts split by p_chrSep ("-" and "/" are taken too), an optional time after a
    ''' blank or a "T". A text in ISO order (year first) is read as such.
    ''' </summary>
    Public Function CStrToDate(ByVal p_strDate As String, ByVal p_iLocale As Integer, ByVal p_chrSep As Char) As Date
        Dim l_strDate As String = If(p_strDate, "").Trim()
        Dim l_strTime As String = ""
        Dim l_iSplit As Integer = l_strDate.IndexOfAny(New Char() {" "c, "T"c})
        Dim l_arrParts As String()
        Dim l_iYear, l_iMonth, l_iDay As Integer
        Dim l_dtRet As Date

        If l_iSplit > 0 Then
            l_strTime = l_strDate.Substring(l_iSplit + 1).Trim()
            l_strDate = l_strDate.Substring(0, l_iSplit)
        End If
        l_arrParts = l_strDate.Split(New Char() {p_chrSep, "-"c, "/"c, "."c})
        If l_arrParts.Length <> 3 OrElse l_strTime.EndsWith("M", StringComparison.OrdinalIgnoreCase) Then
            ' Any other form (a 12-hour time ...) is read in the current culture.
            Return Date.Parse(p_strDate, CultureInfo.CurrentCulture)
        End If

        If l_arrParts(0).Length = 4 Then
            l_iYear = CInt(l_arrParts(0)) : l_iMonth = CInt(l_arrParts(1)) : l_iDay = CInt(l_arrParts(2))
        ElseIf m_IsMonthFirst(p_iLocale) Then
            l_iMonth = CInt(l_arrParts(0)) : l_iDay = CInt(l_arrParts(1)) : l_iYear = CInt(l_arrParts(2))
        Else
            l_iDay = CInt(l_arrParts(0)) : l_iMonth = CInt(l_arrParts(1)) : l_iYear = CInt(l_arrParts(2))
        End If

        l_dtRet = New Date(l_iYear, l_iMonth, l_iDay)
        If l_strTime <> "" Then
            l_dtRet = l_dtRet.Add(TimeSpan.Parse(l_strTime.TrimEnd("Z"c), CultureInfo.InvariantCulture))
        End If
        Return l_dtRet
    End Function

    Private Shared Function m_IsMonthFirst(ByVal p_iLocale As Integer) As Boolean
        Return p_iLocale = 1033
    End Function

    ''' <summary>
    ''' True for a date of the files: MM-dd-yyyy or MM/dd/yyyy (ten characters).
    ''' </summary>
    Public Function IsValidDate(ByVal p_strDate As String) As Boolean
        Dim l_dt As Date
        If String.IsNullOrEmpty(p_strDate) OrElse p_strDate.Length <> 10 Then Return False
        Return Date.TryParseExact(p_strDate, New String() {"MM-dd-yyyy", "MM/dd/yyyy"}, CultureInfo.InvariantCulture, DateTimeStyles.None, l_dt)
    End Function
#End Region

#Region "Nombres"

    ''' <summary>
    ''' True for a positive amount with at most three decimals (point or comma).
    ''' </summary>
    Public Function IsValidAmount(ByVal p_strAmount As String) As Boolean
        If String.IsNullOrEmpty(p_strAmount) Then Return False
        If Not Regex.IsMatch(p_strAmount.Trim(), "^\d+([.,]\d{1,3})?$") Then Return False
        Return AmountToDbl(p_strAmount) > 0
    End Function

    ''' <summary>
    ''' True for an unsigned integer.
    ''' </summary>
    Public Function IsValidNumber(ByVal p_strNumber As String) As Boolean
        If String.IsNullOrEmpty(p_strNumber) Then Return False
        Return Regex.IsMatch(p_strNumber.Trim(), "^\d+$")
    End Function

    ''' <summary>
    ''' True for an exchange rate: a positive decimal number with a point.
    ''' </summary>
    Public Function IsValidRate(ByVal p_strRate As String) As Boolean
        Dim l_decVal As Decimal
        If String.IsNullOrEmpty(p_strRate) OrElse Not Regex.IsMatch(p_strRate.Trim(), "^\d+(\.\d+)?$") Then Return False
        Return Decimal.TryParse(p_strRate.Trim(), NumberStyles.AllowDecimalPoint, CultureInfo.InvariantCulture, l_decVal) AndAlso l_decVal > 0
    End Function
#End Region

#Region "Pays / devises"

    ''' <summary>
    ''' ISO 4217 currency code, in capitals (shared list of DTSCOMMONPAY).
    ''' </summary>
    Public Function IsCurrencyCode(ByVal p_strCode As String) As Boolean
        If String.IsNullOrEmpty(p_strCode) Then Return False
        Return New DTSCOMMONPAY.SERVEROBRLib.Currency().GetCcyList(1033).Exists(Function(p_oCcy) p_oCcy.Code = p_strCode)
    End Function

    Public Function IsCountryInSEPAZone(ByVal p_strCode As String) As Boolean
        If String.IsNullOrEmpty(p_strCode) Then Return False
        Return Array.IndexOf(m_arrSEPAZone, p_strCode.Trim().ToUpperInvariant()) >= 0
    End Function

    ''' <summary>
    ''' National currency of a country, "" when none is known.
    ''' </summary>
    Public Function GetDeviseCodeFromCountryCode(ByVal p_strCode As String) As String
        Return m_GetMapValue(m_strCountryCurrency, p_strCode)
    End Function

    ''' <summary>
    ''' A payment is domestic when both accounts are in the same country, or when p_strRules groups
    ''' the two countries: groups separated by ";", countries of a group by "," (for example
    ''' "FR,MC,GP,MQ,RE;BE,LU").
    ''' </summary>
    Public Function IsDomesticPayment(ByVal p_strDbCountry As String, ByVal p_strCrCountry As String, Optional ByVal p_strRules As String = "") As Boolean
        Dim l_strDb As String = If(p_strDbCountry, "").Trim().ToUpperInvariant()
        Dim l_strCr As String = If(p_strCrCountry, "").Trim().ToUpperInvariant()

        If l_strDb = "" OrElse l_strCr = "" Then Return False
        If l_strDb = l_strCr Then Return True
        For Each l_strGroup As String In If(p_strRules, "").ToUpperInvariant().Split(";"c)
            Dim l_lstGroup As New List(Of String)
            For Each l_strCty As String In l_strGroup.Split(","c)
                l_lstGroup.Add(l_strCty.Trim())
            Next
            If l_lstGroup.Contains(l_strDb) AndAlso l_lstGroup.Contains(l_strCr) Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' BIC control of a profile: 0 none, 1 mandatory for the third party (DEBTOR), 2 mandatory for
    ''' the entity (ENTITY), 3 for both.
    ''' </summary>
    Public Function IsBicMandatory(ByVal p_iValBicCtrl As Integer, ByVal p_strInter As String) As Boolean
        Select Case If(p_strInter, "").ToUpperInvariant()
            Case "DEBTOR"
                Return p_iValBicCtrl = 1 OrElse p_iValBicCtrl = 3
            Case "ENTITY"
                Return p_iValBicCtrl = 2 OrElse p_iValBicCtrl = 3
        End Select
        Return False
    End Function
#End Region

#Region "IBAN / BIC / ICS"

    ''' <summary>
    ''' Rest modulo 97 of an IBAN-ordered text, letters counted A=10 ... Z=35; -1 when the text
    ''' holds anything else.
    ''' </summary>
    Private Shared Function m_Mod97(ByVal p_strText As String) As Integer
        Dim l_iRest As Integer = 0
        For Each l_chr As Char In p_strText.ToUpperInvariant()
            If Char.IsDigit(l_chr) Then
                l_iRest = (l_iRest * 10 + (AscW(l_chr) - 48)) Mod 97
            ElseIf l_chr >= "A"c AndAlso l_chr <= "Z"c Then
                l_iRest = (l_iRest * 100 + (AscW(l_chr) - 55)) Mod 97
            Else
                Return -1
            End If
        Next
        Return l_iRest
    End Function

    ''' <summary>
    ''' IBAN check digits ("kk") of the account p_strAccount (BBAN) in country p_strCountry; the
    ''' country is taken from the BIC (characters 5-6) when it is empty. "" when no key can be
    ''' computed.
    ''' </summary>
    Public Function GetIBANKeyAccount(ByVal p_strAccount As String, ByVal p_strCountry As String, ByVal p_strBic As String) As String
        Dim l_strCountry As String = If(p_strCountry, "").Trim().ToUpperInvariant()
        Dim l_strAccount As String = If(p_strAccount, "").Replace(" ", "").ToUpperInvariant()
        Dim l_iRest As Integer

        If l_strCountry = "" AndAlso Not String.IsNullOrEmpty(p_strBic) AndAlso p_strBic.Length >= 6 Then
            l_strCountry = p_strBic.Substring(4, 2).ToUpperInvariant()
        End If
        If l_strCountry.Length <> 2 OrElse l_strAccount = "" Then Return ""

        l_iRest = m_Mod97(l_strAccount & l_strCountry & "00")
        If l_iRest < 0 Then Return ""
        Return (98 - l_iRest).ToString("00")
    End Function

    ''' <summary>
    ''' True when country + key + account make a valid IBAN: known length for the country (when the
    ''' country has IBANs) and check digits right. p_strBic gives the country when it is empty.
    ''' </summary>
    Public Function IsValidIBANAccount(ByVal p_strAccount As String, ByVal p_strCountry As String, ByVal p_strBic As String, ByVal p_strKey As String) As Boolean
        Dim l_strCountry As String = If(p_strCountry, "").Trim().ToUpperInvariant()
        Dim l_strIban As String

        If l_strCountry = "" AndAlso Not String.IsNullOrEmpty(p_strBic) AndAlso p_strBic.Length >= 6 Then
            l_strCountry = p_strBic.Substring(4, 2).ToUpperInvariant()
        End If
        l_strIban = l_strCountry & If(p_strKey, "").Trim() & If(p_strAccount, "").Replace(" ", "").ToUpperInvariant()
        Return m_IsValidIban(l_strIban)
    End Function

    Private Shared Function m_IsValidIban(ByVal p_strIban As String) As Boolean
        Dim l_strLen As String
        If String.IsNullOrEmpty(p_strIban) OrElse p_strIban.Length < 5 OrElse Not Regex.IsMatch(p_strIban, "^[A-Z]{2}\d{2}[A-Z0-9]+$") Then Return False
        l_strLen = m_GetMapValue(m_strIbanLengths, p_strIban.Substring(0, 2))
        If l_strLen <> "" AndAlso CInt(l_strLen) <> p_strIban.Length Then Return False
        Return m_Mod97(p_strIban.Substring(4) & p_strIban.Substring(0, 4)) = 1
    End Function

    ''' <summary>
    ''' Check digits of a SEPA creditor identifier (ICS: CCkkZZZnnnn...): computed over the national
    ''' identifier (from the 8th character), the country and "00", as for an IBAN.
    ''' </summary>
    Public Function GetIcsKey(ByVal p_strIcs As String) As String
        Dim l_strIcs As String = If(p_strIcs, "").Trim().ToUpperInvariant()
        Dim l_iRest As Integer
        If l_strIcs.Length < 8 Then Return ""
        l_iRest = m_Mod97(l_strIcs.Substring(7) & l_strIcs.Substring(0, 2) & "00")
        If l_iRest < 0 Then Return ""
        Return (98 - l_iRest).ToString("00")
    End Function

    ''' <summary>
    ''' Bank identifier held in an IBAN (its position depends on the country), "" when unknown.
    ''' </summary>
    Private Shared Function m_GetBankIdFromIban(ByVal p_strIban As String) As String
        Dim l_strIban As String = If(p_strIban, "").Replace(" ", "").ToUpperInvariant()
        Dim l_strPos As String
        If l_strIban.Length < 4 Then Return ""
        l_strPos = m_GetMapValue(m_strIbanBankId, l_strIban.Substring(0, 2))
        If l_strPos = "" Then Return ""
        Dim l_iStart As Integer = CInt(l_strPos.Split(","c)(0))
        Dim l_iLen As Integer = CInt(l_strPos.Split(","c)(1))
        If l_strIban.Length < l_iStart + l_iLen Then Return ""
        Return l_strIban.Substring(l_iStart, l_iLen)
    End Function

    ''' <summary>
    ''' Runs a query on p_oCmd, or on its own connection to p_strDsn when p_oCmd is Nothing, and
    ''' returns the first column of every row.
    ''' </summary>
    Private Function m_QueryBic(ByVal p_strDsn As String, ByRef p_oCmd As ADODB.Command, ByVal p_strSql As String, ByVal p_arrParams As String()) As List(Of String)
        Dim l_lstRet As New List(Of String)
        Dim l_oConn As ADODB.Connection = Nothing
        Dim l_oCmd As ADODB.Command = Nothing
        Dim l_oRs As ADODB.Recordset
        Dim l_iI As Integer

        Try
            If p_oCmd IsNot Nothing Then
                l_oCmd = m_NewCommand(p_oCmd)
            Else
                Dim l_strDsn As String = p_strDsn
                If String.IsNullOrEmpty(l_strDsn) AndAlso TypeOf Me Is BASE Then l_strDsn = CType(Me, BASE).Dsn_Fi
                l_oConn = New ADODB.Connection
                l_oConn.CursorLocation = CursorLocationEnum.adUseClient
                l_oConn.Open(l_strDsn)
                l_oCmd = New ADODB.Command
                l_oCmd.ActiveConnection = l_oConn
            End If
            l_oCmd.CommandText = p_strSql
            For l_iI = 0 To p_arrParams.Length - 1
                l_oCmd.Parameters.Append(l_oCmd.CreateParameter("P" & l_iI.ToString(), DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 64, p_arrParams(l_iI)))
            Next
            Try
                l_oRs = l_oCmd.Execute()
                Do While Not l_oRs.EOF
                    If Not IsDBNull(l_oRs.Fields(0).Value) Then l_lstRet.Add(l_oRs.Fields(0).Value.ToString().Trim())
                    l_oRs.MoveNext()
                Loop
                l_oRs.Close()
            Finally
                For l_iI = 0 To p_arrParams.Length - 1
                    l_oCmd.Parameters.Delete("P" & l_iI.ToString())
                Next
            End Try
        Finally
            If l_oConn IsNot Nothing AndAlso l_oConn.State = ObjectStateEnum.adStateOpen Then l_oConn.Close()
        End Try

        Return l_lstRet
    End Function

    ''' <summary>
    ''' BIC of the bank an IBAN belongs to, from the bank directory BIC (BIC, CODEPAYS, IDBANK);
    ''' "" when the bank is not found.
    ''' </summary>
    Public Function DeduireBic(ByVal p_strDsn As String, ByVal p_strCountryCode As String, ByVal p_strCpteIban As String, ByRef p_oCmd As ADODB.Command) As String
        Dim l_strBankId As String = m_GetBankIdFromIban(p_strCpteIban)
        Dim l_lstBic As List(Of String)
        If l_strBankId = "" Then Return ""
        l_lstBic = m_QueryBic(p_strDsn, p_oCmd, "SELECT BIC FROM BIC WHERE CODEPAYS = ? AND IDBANK = ? ORDER BY BIC", New String() {If(p_strCountryCode, "").Trim().ToUpperInvariant(), l_strBankId})
        Return If(l_lstBic.Count > 0, l_lstBic(0), "")
    End Function

    ''' <summary>
    ''' True when the bank identifier held in the IBAN is a bank of the directory for the country.
    ''' </summary>
    Public Function ValIbanIdBank(ByVal p_strDsn As String, ByVal p_strCountryCode As String, ByVal p_strCpteIban As String, ByRef p_oCmd As ADODB.Command) As Boolean
        Return DeduireBic(p_strDsn, p_strCountryCode, p_strCpteIban, p_oCmd) <> ""
    End Function

    ''' <summary>
    ''' True when the BIC is one of the BICs of the bank the IBAN belongs to (compared on the first
    ''' eight characters). An IBAN whose bank is not in the directory is not a valid combination.
    ''' </summary>
    Public Function ValCombiBicIban(ByVal p_strDsn As String, ByVal p_strCountryCode As String, ByVal p_strCpteIban As String, ByVal p_strBicCode As String, ByRef p_oCmd As ADODB.Command) As Boolean
        Dim l_strBankId As String = m_GetBankIdFromIban(p_strCpteIban)
        Dim l_strBic8 As String = Left(If(p_strBicCode, "").Trim().ToUpperInvariant(), 8)
        If l_strBankId = "" OrElse l_strBic8.Length <> 8 Then Return False
        For Each l_strBic As String In m_QueryBic(p_strDsn, p_oCmd, "SELECT BIC FROM BIC WHERE CODEPAYS = ? AND IDBANK = ?", New String() {If(p_strCountryCode, "").Trim().ToUpperInvariant(), l_strBankId})
            If String.Compare(Left(l_strBic.ToUpperInvariant(), 8), l_strBic8) = 0 Then Return True
        Next
        Return False
    End Function
#End Region

#Region "Codes"

    ''' <summary>
    ''' Code of the type of "other identifier" of a party, as the import stores it (0 for none,
    ''' 10000 for an unknown type).
    ''' </summary>
    Public Function TranslateOtherIdentifierType(ByVal p_strType As String) As String
        Select Case If(p_strType, "").ToUpper()
            Case "" : Return "0"
            Case "BE" : Return "1"
            Case "DUNS" : Return "2"
            Case "GB" : Return "3"
            Case "ISO" : Return "4"
            Case "SIREN" : Return "5"
            Case "ZZZ" : Return "6"
            Case "NIF" : Return "7"
            Case "ABA" : Return "8"
            Case "CHIPS" : Return "9"
            Case "CHAPS" : Return "10"
            Case "OTHER" : Return "11"
            Case "SIA" : Return "15"
            Case "ABI" : Return "16"
            Case "MATRICOLA" : Return "17"
            Case "CODFISCALE" : Return "18"
            Case "CODCLIENTE" : Return "19"
            Case "CODFORNITORE" : Return "20"
            Case "NIE" : Return "21"
            Case "BEI" : Return "35"
            Case "IBEI" : Return "36"
            Case "CUC" : Return "47"
            Case "VATNUMBER" : Return "48"
            Case "TAXCODE" : Return "49"
        End Select
        Return "10000"
    End Function

    ''' <summary>
    ''' Cause text of a status as the history shows it, inside a CDATA section.
    ''' </summary>
    Public Function TranslateCause(ByVal p_strCause As String) As String
        Return If(p_strCause, "").Replace("]]>", "]]&gt;")
    End Function

    ''' <summary>
    ''' True for an ISO 20022 document type of a remittance (invoice, credit note ...).
    ''' </summary>
    Public Function IsInvoiceType(ByVal p_strType As String) As Boolean
        Dim l_arrTypes As String() = {"MSIN", "CNFA", "DNFA", "CINV", "CREN", "DEBN", "HIRI", "SBIN", "CMCN", "SOAC", "DISP", "BOLD", "VCHR", "AROI", "TSUT", "PUOR", "RADM", "RPIN", "SCOR"}
        Return Array.IndexOf(l_arrTypes, If(p_strType, "").Trim().ToUpperInvariant()) >= 0
    End Function

    ''' <summary>
    ''' True for a product code of an economic reason: 1 to 10 letters or digits.
    ''' </summary>
    Public Function IsProductCode(ByVal p_strCode As String) As Boolean
        Return Regex.IsMatch(If(p_strCode, "").Trim(), "^[A-Za-z0-9]{1,10}$")
    End Function

    ''' <summary>
    ''' Economic reason codes of the balance of payments declarations. The closed lists are those of
    ''' the national formats (three digits; four for the Netherlands); with p_strOpen "YES" any
    ''' code of one to ten letters or digits is taken.
    ''' </summary>
    Public Function IsEcomotif(ByVal p_strCode As String, Optional ByVal p_strOpen As String = "NO") As Boolean
        Return m_IsEcoCode(p_strCode, p_strOpen, "^\d{3}$")
    End Function

    Public Function IsEcomotifES(ByVal p_strCode As String, Optional ByVal p_strOpen As String = "NO") As Boolean
        Return m_IsEcoCode(p_strCode, p_strOpen, "^\d{3}$")
    End Function

    Public Function IsEcomotifAE(ByVal p_strCode As String, Optional ByVal p_strOpen As String = "NO") As Boolean
        Return m_IsEcoCode(p_strCode, p_strOpen, "^[A-Z0-9]{3}$")
    End Function

    Public Function IsEcomotifBLIC(ByVal p_strCode As String) As Boolean
        Return m_IsEcoCode(p_strCode, "NO", "^\d{3}$")
    End Function

    Public Function IsEcomotifDE(ByVal p_strCode As String) As Boolean
        Return m_IsEcoCode(p_strCode, "NO", "^\d{3}$")
    End Function

    Public Function IsEcomotifNL(ByVal p_strCode As String) As Boolean
        Return m_IsEcoCode(p_strCode, "NO", "^\d{4}$")
    End Function

    Private Shared Function m_IsEcoCode(ByVal p_strCode As String, ByVal p_strOpen As String, ByVal p_strPattern As String) As Boolean
        Dim l_strCode As String = If(p_strCode, "").Trim().ToUpperInvariant()
        If String.Compare(If(p_strOpen, "").ToString().Trim().ToUpperInvariant(), "YES") = 0 Then
            Return Regex.IsMatch(l_strCode, "^[A-Z0-9]{1,10}$")
        End If
        Return Regex.IsMatch(l_strCode, p_strPattern)
    End Function

    ''' <summary>
    ''' Document type and sign of an invoice line: the structured (XML) type when the profile says
    ''' so (p_strProfXmlType YES), else the plain type when p_strProfType is YES; the sign when
    ''' p_strProfSign is YES. A value not asked for is left as the caller set it.
    ''' </summary>
    Public Sub DeductFactTypeSign(ByRef p_strType As String, ByRef p_strSign As String, ByVal p_strVirType As String, ByVal p_strProfType As String, ByVal p_strProfSign As String, ByVal p_strProfXmlType As String, ByVal p_strDbType As String, ByVal p_strDbSign As String, ByVal p_strDbTypeXml As String)
        If String.Compare(p_strProfXmlType, "YES") = 0 Then
            p_strType = If(p_strDbTypeXml, "").Trim()
        ElseIf String.Compare(p_strProfType, "YES") = 0 Then
            p_strType = If(p_strDbType, "").Trim()
        End If
        If String.Compare(p_strProfSign, "YES") = 0 Then
            p_strSign = If(p_strDbSign, "").Trim()
        End If
    End Sub
#End Region

#Region "Fichiers / journal"

    ''' <summary>
    ''' Creates an empty file named prefix + unique part + "." + extension in p_strDirectory and
    ''' returns its full name.
    ''' </summary>
    Public Function Get_TempFileName(ByVal p_strDirectory As String, ByVal p_strPrefix As String, ByVal p_strExt As String) As String
        Dim l_strName As String
        Do
            l_strName = Path.Combine(p_strDirectory, p_strPrefix & Guid.NewGuid().ToString("N").Substring(0, 8) & "." & p_strExt)
        Loop While File.Exists(l_strName)
        Using l_oFile As FileStream = New FileStream(l_strName, FileMode.CreateNew)
        End Using
        Return l_strName
    End Function

    ''' <summary>
    ''' Writes to the event log of the source; where there is no event log (Mono), to the trace.
    ''' </summary>
    Public Sub WriteEventLog(ByVal p_strSource As String, ByVal p_strMessage As String, ByVal p_eType As EventLogEntryType)
        Try
            If Environment.OSVersion.Platform = PlatformID.Win32NT Then
                EventLog.WriteEntry(p_strSource, p_strMessage, p_eType)
                Return
            End If
        Catch ex As Exception
        End Try
        Select Case p_eType
            Case EventLogEntryType.Error
                Trace.TraceError("[{0}] {1}", p_strSource, p_strMessage)
            Case EventLogEntryType.Warning
                Trace.TraceWarning("[{0}] {1}", p_strSource, p_strMessage)
            Case Else
                Trace.TraceInformation("[{0}] {1}", p_strSource, p_strMessage)
        End Select
    End Sub
#End Region

#Region "Compte local (IBAN)"

    ''' <summary>
    ''' Clears p_iLength bytes of unmanaged memory.
    ''' </summary>
    Public Shared Sub ZeroMemory(ByVal p_ptrDest As IntPtr, ByVal p_iLength As UInteger)
        For l_iI As Integer = 0 To CInt(p_iLength) - 1
            Marshal.WriteByte(p_ptrDest, l_iI, 0)
        Next
    End Sub

    ''' <summary>
    ''' Writes the local account (BBAN: the IBAN without country and key) of a valid IBAN as an ANSI
    ''' string into p_ptrAccount (at most p_iAccountSize characters, the byte after them left as
    ''' is). Returns 0, 1 for an IBAN that is not valid, 2 when the buffer is too small. The other
    ''' outputs (bank and branch) are not asked for by the callers and stay untouched.
    ''' </summary>
    Public Shared Function ExtractSbeAccountFromIBAN(ByVal p_strIban As String, ByVal p_ptrAccount As IntPtr, ByVal p_iAccountSize As Integer, ByVal p_ptrBank As IntPtr, ByVal p_iBankSize As Integer, ByVal p_ptrBranch As IntPtr, ByVal p_iBranchSize As Integer) As Integer
        Dim l_strIban As String = If(p_strIban, "").Replace(" ", "").ToUpperInvariant()
        Dim l_strBban As String
        If Not m_IsValidIban(l_strIban) Then Return 1
        l_strBban = l_strIban.Substring(4)
        If l_strBban.Length > p_iAccountSize Then Return 2
        For l_iI As Integer = 0 To l_strBban.Length - 1
            Marshal.WriteByte(p_ptrAccount, l_iI, CByte(AscW(l_strBban(l_iI))))
        Next
        Return 0
    End Function
#End Region

End Class
