' Rewrites one imported field value in place, choosing the rule by which XML path the value came
' from. Textual identifier-type codes for parties, banks and accounts become numeric code strings,
' and payee/payor kind words become 1 to 3. An empty payee identification code becomes an ODBC
' space expression, and IBAN-shaped local account identifiers are cut down to their account part
' by a native extraction call. Unrecognised codes become "10000", and the method returns False on
' every path through the Try. Exceptions are re-raised as COM errors, and any unmanaged buffer it
' allocates is released in Finally.
Imports ADODB
Imports DTSCOMMONPAY
Imports System
Imports System.Runtime.InteropServices


Partial Public Class ImplIMP : Inherits BASE
#Region "Control du champ via_virtual_imp"
    ''' <summary>
    ''' Tests p_strXmlPath with Contains in a fixed order, and the first test that matches wins, so
    ''' a new path placed later could be shadowed by an earlier, broader substring. p_strValue is
    ''' both input and output: the caller reads the converted text back through ByRef.
    ''' </summary>
    Private Function m_CtrlI_beneffromvirimp(ByVal p_strXmlPath As String, _
                                           ByRef p_strValue As String, _
                                           ByRef p_oCmd As ADODB.Command) As Boolean
        Dim intReturn As Integer
        ' Starts at IntPtr.Zero so that Finally frees memory only when the account branch actually
        ' allocated it.
        Dim pointer As IntPtr = IntPtr.Zero

        Try
            If (p_strXmlPath.Contains("identification/other_identifier_type")) Then
                ' ToUpper makes the match case-insensitive, e.g. "duns" becomes "2". A Nothing
                ' value throws here and ends in the Catch block.
                Select Case p_strValue.ToString.ToUpper
                    ' For party identifiers, an empty code is accepted and maps to "0".
                    Case ""
                        p_strValue = "0"
                    Case "BE"
                        p_strValue = "1"
                    Case "DUNS"
                        p_strValue = "2"
                    Case "GB"
                        p_strValue = "3"
                    Case "ISO"
                        p_strValue = "4"
                    Case "SIREN"
                        p_strValue = "5"
                    Case "ZZZ"
                        p_strValue = "6"
                    Case "NIF"
                        p_strValue = "7"
                    Case "ABA"
                        p_strValue = "8"
                    Case "CHIPS"
                        p_strValue = "9"
                    Case "CHAPS"
                        p_strValue = "10"
                    Case "OTHER"
                        p_strValue = "11"
                    Case "SIA"
                        p_strValue = "15"
                    Case "ABI"
                        p_strValue = "16"
                    Case "MATRICOLA"
                        p_strValue = "17"
                    Case "CODFISCALE"
                        p_strValue = "18"
                    Case "CODCLIENTE"
                        p_strValue = "19"
                    Case "CODFORNITORE"
                        p_strValue = "20"
                        ' Institution Type | DE030 | CODE
                    Case "NIE"
                        p_strValue = "21"
                    Case "BEI"
                        p_strValue = "35"
                    Case "IBEI"
                        p_strValue = "36"
                    Case "CUC"
                        p_strValue = "47"
                    Case "VATNUMBER"
                        p_strValue = "48"
                    Case "TAXCODE"
                        p_strValue = "49"
                    ' "10000" marks an unknown code, and the method still returns False, so
                    ' rejecting it is left to whatever reads the value later.
                    Case Else
                        p_strValue = "10000"
                End Select
                ' After mapping, the value is final, and no further path tests run.
                Return False
            ElseIf (p_strXmlPath.Contains("payee_bank/other_identifier_type") OrElse _
                   p_strXmlPath.Contains("payor_bank/other_identifier_type")) Then
                ' The bank list repeats 0 to 21 and adds national clearing codes 22 to 34, 37 to
                ' 46 and 60 to 67. The party-only codes BEI, IBEI, CUC, VATNUMBER and TAXCODE are
                ' absent here, so for a bank they become "10000".
                Select Case p_strValue.ToString.ToUpper
                    Case ""
                        p_strValue = "0"
                    Case "BE"
                        p_strValue = "1"
                    Case "DUNS"
                        p_strValue = "2"
                    Case "GB"
                        p_strValue = "3"
                    Case "ISO"
                        p_strValue = "4"
                    Case "SIREN"
                        p_strValue = "5"
                    Case "ZZZ"
                        p_strValue = "6"
                    Case "NIF"
                        p_strValue = "7"
                    Case "ABA"
                        p_strValue = "8"
                    Case "CHIPS"
                        p_strValue = "9"
                    Case "CHAPS"
                        p_strValue = "10"
                    Case "OTHER"
                        p_strValue = "11"
                        ' Bankleitzahl code (DE)
                    Case "BLZCODE"
                        p_strValue = "12"
                        ' Sort code (UK)
                    Case "SORTCODE"
                        p_strValue = "13"
                        'Numero Clearing (CH)
                    Case "NUMCLEARING"
                        p_strValue = "14"
                    Case "SIA"
                        p_strValue = "15"
                    Case "ABI"
                        p_strValue = "16"
                    Case "MATRICOLA"
                        p_strValue = "17"
                    Case "CODFISCALE"
                        p_strValue = "18"
                    Case "CODCLIENTE"
                        p_strValue = "19"
                    Case "CODFORNITORE"
                        p_strValue = "20"
                        ' Institution Type | DE030 | CODE
                    Case "NIE"
                        p_strValue = "21"
                    Case "FEDWIRE"
                        p_strValue = "22"
                    Case "CODBKFR"
                        p_strValue = "23"
                    Case "NUMCLEARINGSE"
                        p_strValue = "24"
                    Case "CODBKIT"
                        p_strValue = "25"
                    Case "CODBKNO"
                        p_strValue = "26"
                    Case "CODBKFI"
                        p_strValue = "27"
                    Case "CODBKDK"
                        p_strValue = "28"
                    Case "BLZCODEAT"
                        p_strValue = "29"
                    Case "CODBKNL"
                        p_strValue = "30"
                    Case "CODBKPT"
                        p_strValue = "31"
                    Case "NUMCLEARINGPT"
                        p_strValue = "32"
                    Case "CODBKES"
                        p_strValue = "33"
                    Case "CODBKCN"
                        p_strValue = "34"
                    Case "BSB"
                        p_strValue = "37"
                    Case "CANPAYRTG"
                        p_strValue = "38"
                    Case "HEBIC"
                        p_strValue = "39"
                    Case "BKCDHK"
                        p_strValue = "40"
                    Case "NSC"
                        p_strValue = "41"
                    Case "IFCS"
                        p_strValue = "42"
                    Case "NZBKCD"
                        p_strValue = "43"
                    Case "KNR"
                        p_strValue = "44"
                    Case "RUBKCD"
                        p_strValue = "45"
                    Case "CHIPSUNID"
                        p_strValue = "46"
                        ' Type de code d'identification | DR02 | CODE
                    Case "CHSIC"
                        p_strValue = "60"
                    Case "GRBIC"
                        p_strValue = "61"
                    Case "JPZGN"
                        p_strValue = "62"
                    Case "PLKNR"
                        p_strValue = "63"
                    Case "SGIBG"
                        p_strValue = "64"
                    Case "TWNCC"
                        p_strValue = "65"
                    Case "USPID"
                        p_strValue = "66"
                    Case "ZANCC"
                        p_strValue = "67"
                    Case Else
                        ' Any bank code not listed above, including the party-only ones, ends
                        ' here.
                        p_strValue = "10000"
                End Select
                Return False
            ElseIf (p_strXmlPath.Contains("payee_account/identifier_type") OrElse _
                    p_strXmlPath.Contains("payor_account/identifier_type")) Then
                ' Identifier type
                Select Case p_strValue.ToString.ToUpper
                    ' Unlike the other code lists, this one has no case for an empty string, so an
                    ' empty account identifier type becomes "10000".
                    Case "LOCAL"
                        p_strValue = "0"
                    Case "IBAN"
                        p_strValue = "1"
                    Case "BBAN"
                        p_strValue = "2"
                    Case Else
                        p_strValue = "10000"
                End Select
                Return False
            ElseIf p_strXmlPath.Contains("payee/identification/identification_code") Then
                ' IsNullOrEmpty also covers Nothing. Only a missing code is replaced, with the
                ' ODBC scalar-function escape for a one-character space, and a non-empty code
                ' passes through unchanged. This branch has no Return, so the function ends with
                ' the default False.
                If String.IsNullOrEmpty(p_strValue) Then
                    p_strValue = "{fn SPACE(1)}"
                End If
            ElseIf (p_strXmlPath.Contains("payee/type") OrElse _
                    p_strXmlPath.Contains("payor/type")) Then
                ' Methods available
                Select Case p_strValue.ToString.ToUpper
                    ' CREDIT is 1, DEBIT is 2 and CREDIT AND DEBIT is 3, matched as a whole string
                    ' after upper-casing.
                    Case "CREDIT"
                        p_strValue = "1"
                    Case "DEBIT"
                        p_strValue = "2"
                    Case "CREDIT AND DEBIT"
                        p_strValue = "3"
                    ' An empty kind is treated the same as CREDIT AND DEBIT and gives "3".
                    Case ""
                        p_strValue = "3"
                    Case Else
                        ' Any other wording, such as "CREDIT/DEBIT", becomes "10000".
                        p_strValue = "10000"

                End Select
                Return False
            ElseIf p_strXmlPath.Contains("payee/payee_account/local_account_identifier") OrElse _
                    p_strXmlPath.Contains("payor/payor_account/local_account_identifier") Then
                '' BE
                '' NL
                '' DE
                '' IT
                '' ES
                '' FR
                '' IE
                '' CH
                '' CZ
                '' GB
                If (p_strValue.Length = 16 AndAlso String.Compare(p_strValue.Substring(0, 2), "BE") = 0) OrElse _
                    (p_strValue.Length = 21 AndAlso String.Compare(p_strValue.Substring(0, 2), "CH") = 0) OrElse _
                    (p_strValue.Length = 24 AndAlso String.Compare(p_strValue.Substring(0, 2), "CZ") = 0) OrElse _
                    (p_strValue.Length = 22 AndAlso String.Compare(p_strValue.Substring(0, 2), "DE") = 0) OrElse _
                    (p_strValue.Length = 24 AndAlso String.Compare(p_strValue.Substring(0, 2), "ES") = 0) OrElse _
                    (p_strValue.Length = 27 AndAlso String.Compare(p_strValue.Substring(0, 2), "FR") = 0) OrElse _
                    (p_strValue.Length = 22 AndAlso String.Compare(p_strValue.Substring(0, 2), "GB") = 0) OrElse _
                    (p_strValue.Length = 22 AndAlso String.Compare(p_strValue.Substring(0, 2), "IE") = 0) OrElse _
                    (p_strValue.Length = 27 AndAlso String.Compare(p_strValue.Substring(0, 2), "IT") = 0) OrElse _
                    (p_strValue.Length = 18 AndAlso String.Compare(p_strValue.Substring(0, 2), "NL") = 0) Then
                    ' Reached only when the value has exactly the IBAN length for its two-letter
                    ' prefix, e.g. "NL" with 18 characters or "FR" with 27. Because AndAlso checks
                    ' the length first, Substring is never called on a string shorter than two
                    ' characters. String.Compare is case-sensitive here, so a lower-case "nl"
                    ' prefix is not matched. The buffer holds one byte per character of the input.
                    pointer = System.Runtime.InteropServices.Marshal.AllocHGlobal(p_strValue.Length)
                    ' Zeroing the buffer means any byte the native call leaves unwritten is
                    ' already a terminator.
                    ZeroMemory(pointer, CUInt(p_strValue.Length))

                    ' The size passed is one less than the buffer, so the final byte can stay zero
                    ' as the ANSI terminator that PtrToStringAnsi stops at. The two IntPtr.Zero/0
                    ' pairs request no other outputs.
                    intReturn = ExtractSbeAccountFromIBAN(p_strValue, _
                                                            pointer, _
                                                            p_strValue.Length - 1, _
                                                            IntPtr.Zero, _
                                                            0, _
                                                            IntPtr.Zero, _
                                                            0)

                    ' A return of 0 means success, and the extracted account text replaces the
                    ' whole input value.
                    If intReturn = 0 Then
                        p_strValue = System.Runtime.InteropServices.Marshal.PtrToStringAnsi(pointer)
                    Else
                        ' A non-zero code is appended to ERROR5 to form the message, and the
                        ' buffer is still freed by Finally.
                        RaiseComException(ERROR5 & intReturn)
                    End If
                End If

                ' Values whose prefix and length do not match any listed country are returned
                ' unchanged.
                Return False
            Else
                ' A path that matches none of the tests leaves the value untouched.
                Return False
            End If
        Catch ex As Exception
            ' WriteStackTrace is a flag shared beyond this method and is never reset here. Only
            ' the first exception raised carries its stack trace, placed inside "<!--" and "-->"
            ' markers, and later ones carry only "[1011]" and the message.
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[1011]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[1011]" & ex.Message)
            End If
        Finally
            ' Finally runs after success, after an exception, and after the early Returns, so the
            ' unmanaged buffer is released exactly once on every path that allocated it.
            If pointer <> IntPtr.Zero Then
                System.Runtime.InteropServices.Marshal.FreeHGlobal(pointer)
            End If

        End Try
    End Function
#End Region


End Class
