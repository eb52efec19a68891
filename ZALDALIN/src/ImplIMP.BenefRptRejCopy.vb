''' <summary>
''' Writes one rejected beneficiary as an XML-like item to the reject report stream and counts it,
''' passing failures to RaiseComException under code 14005.
''' </summary>
Public Class ImplIMP
    Inherits BASE

#Region "Private Methods"

    ' Méthode de production du rapport d'erreur
    ' sp_CrtBFERPRpt
    ' Date : 07/20/2005
    Private Sub m_BenefRptRej(ByRef p_oHashBenefValue As Hashtable, ByRef p_hwdRptRejectFile As IO.StreamWriter, ByVal p_intI As Integer, ByVal p_strMotif As String, ByVal p_strErrDesc As String, ByRef p_iNbOfRej As Integer)
        Try

            ' Vérificatoion du fichier de rapport 
            If Debug Then Console.WriteLine("Motif :   [{0}] Desc : [{1}]", p_strMotif, p_strErrDesc)

            ' Without a writer, code 14005.1 is raised with the motif and description.
            If p_hwdRptRejectFile Is Nothing Then
                RaiseComException("[14005.1]" & p_strMotif & " " & p_strErrDesc)
            End If

            ' Fichier de rejet 
            p_hwdRptRejectFile.WriteLine("<benef><item m=""{0}"" r=""{1}"">", p_strMotif.ToString, p_intI.ToString)
            p_hwdRptRejectFile.WriteLine("<err><![CDATA[{0}]]></err>", p_strErrDesc.ToString)
            ' Even row indexes tag the item clsRqLstLight and odd ones clsRqLst, so row 4 gives
            ' clsRqLstLight and row 7 gives clsRqLst.
            If p_intI Mod 2 = 0 Then
                p_hwdRptRejectFile.WriteLine("<class>clsRqLstLight</class>")
            Else
                p_hwdRptRejectFile.WriteLine("<class>clsRqLst</class>")
            End If
            ' Each key must exist in the hashtable, because a missing one yields Nothing, whose
            ' ToString throws into the catch.
            p_hwdRptRejectFile.WriteLine("<b_name><![CDATA[{0}-{1}]]></b_name>", p_oHashBenefValue("BENEF_NAME").ToString, p_oHashBenefValue("BENEF_LABEL").ToString)
            p_hwdRptRejectFile.WriteLine("<b_bank_country><![CDATA[{0}]]></b_bank_country>", p_oHashBenefValue("BENEF_BANK_COUNTRY").ToString)
            p_hwdRptRejectFile.WriteLine("<b_rib><![CDATA[{0}]]></b_rib>", p_oHashBenefValue("BENEF_RIB").ToString)
            p_hwdRptRejectFile.WriteLine("</item></benef>")


            ' The count rises only after every line is written, so a failed write leaves it
            ' unchanged.
            p_iNbOfRej += 1

        Catch p_oEx As Exception
            ' Only the first failure, while WriteStackTrace is false, carries the stack trace
            ' inside an XML comment.
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[14005]" & p_oEx.Message & "<!--" & p_oEx.StackTrace & "-->")
            Else
                RaiseComException("[14005]" & p_oEx.Message)
            End If
        End Try
    End Sub

#End Region

End Class
