Imports ZALDALIN.Constantes
Imports System.Data.SqlClient
Imports System.Xml.XPath
Imports COMTOOLS
Imports System.Security.Cryptography


Partial Public Class ImplIMP
    Inherits BASE

#Region "----Controles Spécifiques plateforme"

#Region "-----IMP ---"


    Private Function m_CtrlI_vcom(ByVal p_strXmlPath As String, ByRef p_strValue As String,
                                    ByRef p_oCmd As ADODB.Command, ByVal p_strLevel As String) As Boolean

        Try

            If p_strXmlPath.Contains("general/type") Then
                'CACHEUR TYPE DE VIREMENT
                If String.Compare(p_strValue, "CO") = 0 Then
                    p_strValue = "4"
                    Return False
                Else
                    p_strValue = "0"
                    Return True
                End If

            ElseIf p_strXmlPath.Contains("general/transaction_category") Then
                'CACHEUR DE CATEGORIE COMPTANT
                '--------------------------------------------------------------------------------------
                If Not m_TestCatSerie(TypeTransaction.VIRCOMMERCE, p_strLevel, p_oCmd, p_strValue) Then
                    If String.Compare(p_strLevel, "RM") = 0 Then
                        RaiseComException(ERROR2_RM_LEVEL)
                    Else
                        RaiseComException(ERROR1_TRM_LEVEL)
                    End If
                End If
                Return False

            ElseIf p_strXmlPath.Contains("transfer/userreference") Then
                'REFERENCE RM
                If String.IsNullOrWhiteSpace(p_strValue) Then
                    p_strValue = m_GetRmRef("4")
                End If

            ElseIf p_strXmlPath.Contains("transfer/fees_imputation") Then

                Select Case p_strValue.ToString.ToUpper
                    Case "PAYOR"
                        p_strValue = "1"
                    Case "PAYEE"
                        p_strValue = "2"
                    Case "SHARED"
                        p_strValue = "3"
                    Case ""
                        'rien à faire
                    Case Else
                        p_strValue = "10000"
                End Select
                Return False

            ElseIf p_strXmlPath.Contains("transfer/payment_mode") Then
                Select Case p_strValue.ToString.ToUpper
                    Case "STANDARD"
                        p_strValue = "1"
                    Case "LTCHECK"
                        p_strValue = "5"
                    Case ""
                        'rien à faire
                    Case Else
                        p_strValue = "10000"
                End Select

                Return False
            ElseIf p_strXmlPath.Contains("payment_advice/mode") Then

                Select Case p_strValue.ToString.ToUpper
                    Case "EDI"
                        p_strValue = "1"
                    Case "EMAIL"
                        p_strValue = "2"
                    Case "FAX"
                        p_strValue = "3"
                    Case "POST"
                        p_strValue = "4"
                    Case "URI"
                        p_strValue = "5"
                    Case Else
                        p_strValue = "0"
                End Select
                If String.IsNullOrEmpty(p_strValue) Then
                    p_strValue = "0"
                End If
                Return False
            ElseIf p_strXmlPath.Contains("payment_advice/hold_information/address") Then

                If (Not String.IsNullOrEmpty(p_strValue)) Then
                    If (p_strValue.Length < 70) Then
                        p_strValue = "N'" + p_strValue.Substring(0, p_strValue.Length).Replace("'", "''") + "',null"
                    Else
                        p_strValue = "N'" + p_strValue.Substring(0, 70).Replace("'", "''") + "',N'" + p_strValue.Substring(70).Replace("'", "''") + "'"
                    End If
                End If

                Return False

            ElseIf p_strXmlPath.Contains("financing/payment_indicator") Then
                Select Case p_strValue.ToString.ToUpper
                    Case "FIN"
                        p_strValue = "1"
                    Case "NFI"
                        p_strValue = "2"
                    Case ""
                        'rien à faire
                    Case Else
                        p_strValue = "10000"
                End Select
                Return False

            ElseIf p_strXmlPath.Contains("financing/payment_action") Then
                Select Case p_strValue.ToString.ToUpper

                    Case "SYSTEMATIC PAYMENT"
                        p_strValue = "1"

                    Case "PAYMENT PROPOSAL"
                        p_strValue = "2"

                    Case "MATURE TRANSFER"
                        p_strValue = "3"

                    Case ""
                        p_strValue = "0"

                    Case Else
                        p_strValue = "10000"


                End Select
                Return False


            ElseIf p_strXmlPath.Contains("invoice_amountgap_reason") Then

                Select Case p_strValue.ToString.ToUpper
                    Case "AGREED PAYMENT"
                        p_strValue = "1"

                    Case "DAMAGED GOODS"
                        p_strValue = "2"

                    Case "EXPRESS DELIVERY"
                        p_strValue = "3"

                    Case "PRICE INFORMATION"
                        p_strValue = "4"

                    Case "PROOF OF DELIVERY REQUIRED"
                        p_strValue = "5"

                    Case "PARTIAL PAYMENT"
                        p_strValue = "6"

                    Case "CONTAINERS RETURN FEES INCLUDED"
                        p_strValue = "7"

                    Case "INVOICE ERROR"
                        p_strValue = "8"

                    Case "ZZZ"
                        p_strValue = "9"

                    Case ""

                    Case Else
                        p_strValue = "10000"

                End Select
                Return False

            End If

            Return False

        Catch ex As Exception

            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[1015]" + ex.Message + "<!--" + ex.StackTrace + "-->")
            Else
                RaiseComException("[1015]" + ex.Message)
            End If

        End Try

    End Function

    Private Function m_CtrlI_chq(ByVal p_strXmlPath As String, ByRef p_strValue As String, _
                                   ByRef p_oCmd As ADODB.Command, ByVal p_strLevel As String) As Boolean

        Try

            If p_strXmlPath.Contains("general/type") Then
                'CACHEUR TYPE DE VIREMENT
                If String.Compare(p_strValue, "CH") = 0 Then
                    p_strValue = "5"
                    Return False
                Else
                    p_strValue = "0"
                    Return True
                End If

            ElseIf p_strXmlPath.Contains("general/transaction_category") Then
                'CACHEUR DE CATEGORIE COMPTANT
                '--------------------------------------------------------------------------------------
                If Not m_TestCatSerie(TypeTransaction.CHK, p_strLevel, p_oCmd, p_strValue) Then
                    If String.Compare(p_strLevel, "RM") = 0 Then
                        RaiseComException(ERROR2_RM_LEVEL)
                    Else
                        RaiseComException(ERROR1_TRM_LEVEL)
                    End If
                End If
                Return False

            ElseIf p_strXmlPath.Contains("transfer/userreference") Then
                'REFERENCE RM
                If String.IsNullOrWhiteSpace(p_strValue) Then
                    p_strValue = m_GetRmRef("5")
                End If


            ElseIf p_strXmlPath.Contains("transfer/finality") Then
                Select Case p_strValue.ToString.ToUpper
                    Case "STANDARD"
                        p_strValue = "0"
                    Case "SALARY"
                        p_strValue = "1"
                    Case "SUPPLIER", "SUPP"
                        p_strValue = "2"
                    Case "PENSION"
                        p_strValue = "3"
                    Case ""
                        'rien à faire
                    Case Else
                        p_strValue = "10000"
                End Select
                Return False
            ElseIf p_strXmlPath.Contains("transfer/fees_imputation") Then

                Select Case p_strValue.ToString.ToUpper
                    Case "PAYOR"
                        p_strValue = "1"
                    Case "PAYEE"
                        p_strValue = "2"
                    Case ""
                        'rien à faire
                    Case Else
                        p_strValue = "10000"
                End Select

            ElseIf p_strXmlPath.Contains("transfer/invoices_nb") Then
                'Cacheur Nb factures
                If String.IsNullOrEmpty(p_strValue) Then
                    p_strValue = "0"
                End If
                Return False
            Else
                Return False
            End If


        Catch ex As Exception

            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[1013]" + ex.Message + "<!--" + ex.StackTrace + "-->")
            Else
                RaiseComException("[1013]" + ex.Message)
            End If

        End Try

    End Function

    Private Function m_CtrlI_prelev(ByVal p_strXmlPath As String, ByRef p_strValue As String,
                                    ByRef p_oCmd As ADODB.Command, ByVal p_strLevel As String) As Boolean

        Try

            If p_strXmlPath.Contains("general/type") Then
                'CACHEUR TYPE DE VIREMENT
                If String.Compare(p_strValue, "PR") = 0 Then
                    p_strValue = "6"
                    Return False
                Else
                    p_strValue = "0"
                    Return True
                End If

            ElseIf p_strXmlPath.Contains("general/transaction_category") Then
                'CACHEUR DE CATEGORIE COMPTANT
                '--------------------------------------------------------------------------------------
                If Not m_TestCatSerie(TypeTransaction.COR, p_strLevel, p_oCmd, p_strValue) Then
                    If String.Compare(p_strLevel, "RM") = 0 Then
                        RaiseComException(ERROR2_RM_LEVEL)
                    Else
                        RaiseComException(ERROR1_TRM_LEVEL)
                    End If
                End If
                Return False

            ElseIf p_strXmlPath.Contains("transfer/userreference") Then
                'REFERENCE RM
                If String.IsNullOrWhiteSpace(p_strValue) Then
                    p_strValue = m_GetRmRef("6")
                End If

            ElseIf p_strXmlPath.Contains("transfer/fees_imputation") Then

                Select Case p_strValue.ToString.ToUpper
                    Case "PAYOR"
                        p_strValue = "1"
                    Case "PAYEE"
                        p_strValue = "2"
                    Case "SHARED"
                        p_strValue = "3"
                    Case ""
                        'rien à faire
                    Case Else
                        p_strValue = "10000"
                End Select
                Return False

            ElseIf p_strXmlPath.Contains("transfer/finality") Then
                Select Case p_strValue.ToString.ToUpper
                    Case "STANDARD"
                        p_strValue = "1"
                    Case "BLUE NUMBER"
                        p_strValue = "2"
                    Case "COLLECTION"
                        p_strValue = "3"
                    Case "DATA COMMUNICATION SERVICE"
                        p_strValue = "4"
                    Case "DIGITAL NETWORK"
                        p_strValue = "5"
                    Case "DIVERSE SERVICES"
                        p_strValue = "6"
                    Case "EARTHSTATESERVICE"
                        p_strValue = "7"
                    Case "ELECTRICITY"
                        p_strValue = "8"
                    Case "FIRST CUSTOMER CLIP"
                        p_strValue = "9"
                    Case "GAS"
                        p_strValue = "10"
                    Case "GAS/ELECTRICITY"
                        p_strValue = "11"
                    Case "GREEN NUMBER"
                        p_strValue = "12"
                    Case "GREEN NUMBER IN"
                        p_strValue = "13"
                    Case "HOUSE LEASE"
                        p_strValue = "14"
                    Case "INSURANCE"
                        p_strValue = "15"
                    Case "LET SYSTEM"
                        p_strValue = "16"
                    Case "MOBILE LET SYSTEM"
                        p_strValue = "17"
                    Case "MOBILE PHONE"
                        p_strValue = "18"
                    Case "PHONE"
                        p_strValue = "19"
                    Case "QUOTA"
                        p_strValue = "20"
                    Case "SANEAMENTO"
                        p_strValue = "21"
                    Case "SUPPLIER", "SUPP"
                        p_strValue = "22"
                    Case "TELEBIP"
                        p_strValue = "23"
                    Case "TELECOMMUNICATION AND POST"
                        p_strValue = "24"
                    Case "TELEVISION"
                        p_strValue = "25"
                    Case "TELEX"
                        p_strValue = "26"
                    Case "TRANSFERT"
                        p_strValue = "27"
                    Case "VAT COLLECTION"
                        p_strValue = "28"
                    Case "VIDEOTEX"
                        p_strValue = "29"
                    Case "WATER"
                        p_strValue = "30"
                    Case "WATER/ELECTRICITY"
                        p_strValue = "31"
                    Case "WATER/SANEAMENTO"
                        p_strValue = "32"
                    Case "RENT"
                        p_strValue = "33"
                    Case Else
                        p_strValue = "10000"
                End Select
                Return False


            ElseIf p_strXmlPath.Contains("transfer/mandate") Then
                If String.IsNullOrEmpty(p_strValue.Trim) Then
                    RaiseComException(ERROR2_TRM_LEVEL)
                End If
            Else
                Return False
            End If

            Return False

        Catch ex As Exception

            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[1016]" + ex.Message + "<!--" + ex.StackTrace + "-->")
            Else
                RaiseComException("[1016]" + ex.Message)
            End If

        End Try

    End Function

#End Region

#End Region

End Class
