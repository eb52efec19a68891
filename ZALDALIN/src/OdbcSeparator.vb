Imports System.Text.RegularExpressions
Imports Microsoft.Win32

''' <summary>
''' Field separator of the text files, as the text driver of the machine is set
''' (Access Connectivity Engine, Engines\Text\Format): TabDelimited, CSVDelimited or Delimited(x);
''' a semicolon otherwise.
''' </summary>
Public Class OdbcSeparator

    Public Sub New()
    End Sub

    Public ReadOnly Property Value As String
        Get
            Dim l_strSeparator As String = ";"
            Dim l_strSetting As String = ""
            Dim l_objKey As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Office\16.0\Access Connectivity Engine\Engines\Text", False)

            If l_objKey IsNot Nothing Then
                l_strSetting = If(l_objKey.GetValue("Format"), "").ToString()
                l_objKey.Close()
            End If

            Select Case l_strSetting.ToLower()
                Case "tabdelimited"
                    l_strSeparator = vbTab
                Case "csvdelimited"
                    l_strSeparator = ","
                Case Else
                    Dim l_objMatch As Match = New Regex("Delimited\((?<separator>.)\)").Match(l_strSetting)
                    If l_objMatch.Success Then
                        l_strSeparator = l_objMatch.Groups("separator").Value
                    End If
            End Select

            Return l_strSeparator
        End Get
    End Property

End Class
