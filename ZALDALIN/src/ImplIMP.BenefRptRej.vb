' Writes one rejected beneficiary as an XML fragment to an open report writer and adds one to the
' caller's rejection count. Any failure is re-raised through RaiseComException under code 14005.
Imports System.Object
Imports System.Collections
Imports System.Runtime.InteropServices
Imports System.IO
Imports LANLENOR.Common
Imports LANLENOR.Impo
Imports LANLENOR.AccessDB

Public Class ImplIMP
    Inherits ZALDALIN.BASE

#Region "Privates functions"
    ''' <summary>
    ''' p_iNbOfRej is ByRef, so the caller's count grows only after the whole fragment is written.
    ''' </summary>
    Private Sub m_BenefRptRej(ByRef p_oHashBenefValue As Hashtable, ByRef p_hwdRptRejectFile As StreamWriter, ByVal p_intI As Integer, _
                  ByVal p_strMotif As String, ByVal p_strErrDesc As String, ByRef p_iNbOfRej As Integer)
        Try
            If Debug = True Then
                Console.WriteLine("Motif :   [{0}] Desc : [{1}]", p_strMotif, p_strErrDesc)
            End If
            If p_hwdRptRejectFile Is Nothing Then
                ' A missing writer is reported with the reason and description under code 14005.1.
                RaiseComException("[14005.1] {" & p_strMotif & "}{" & p_strErrDesc & "}")
            End If

            ' Attribute m carries the reason and r the index p_intI.
            p_hwdRptRejectFile.WriteLine("<benef><item m=" & Chr(34) & "{0}" & Chr(34) & " r=" & Chr(34) & "{1}" & Chr(34) & ">", p_strMotif.ToString, p_intI.ToString)
            p_hwdRptRejectFile.WriteLine("<err><![CDATA[{0}]]></err>", p_strErrDesc.ToString)

            ' Even index writes clsRqLstLight and odd writes clsRqLst; for example, 4 gives
            ' clsRqLstLight and 7 gives clsRqLst.
            If ((p_intI Mod 2) = 0) Then
                p_hwdRptRejectFile.WriteLine("<class>clsRqLstLight</class>")
            Else
                p_hwdRptRejectFile.WriteLine("<class>clsRqLst</class>")
            End If

            ' The four BENEF_ keys must be present, because a missing one makes ToString fail into
            ' the Catch.
            p_hwdRptRejectFile.WriteLine("<b_name><![CDATA[{0}-{1}]]></b_name>", p_oHashBenefValue.Item("BENEF_NAME").ToString, p_oHashBenefValue.Item("BENEF_LABEL").ToString)
            p_hwdRptRejectFile.WriteLine("<b_bank_country><![CDATA[{0}]]></b_bank_country>", p_oHashBenefValue.Item("BENEF_BANK_COUNTRY").ToString)
            p_hwdRptRejectFile.WriteLine("<b_rib><![CDATA[{0}]]></b_rib>", p_oHashBenefValue.Item("BENEF_RIB").ToString)
            p_hwdRptRejectFile.WriteLine("</item></benef>")
            p_iNbOfRej += 1
        Catch ex As Exception
            ' Only the first failure carries the stack trace, inside an XML comment.
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[14005]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[14005]" & ex.Message)
            End If
        End Try
    End Sub

#End Region

End Class
