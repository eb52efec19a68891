Imports System.Text
Imports System.IO
Imports System.IO.Compression
Imports System.Xml.XPath
Imports System.Xml.Xsl
Imports Newtonsoft.Json

''' <summary>
''' TOOLS: XML, JSON and base64 helpers.
''' </summary>
Partial Public Class TOOLS

#Region "XML"

    ''' <summary>
    ''' Puts the text of the first node p_strXPath selects in p_objNav under the key p_strKey of
    ''' p_htValues; "" when there is no such node. With p_blnReplace the key is set (it may already
    ''' be there), otherwise it is added (it must not be there yet).
    ''' </summary>
    Public Sub SetTagValue(ByRef p_htValues As Hashtable, ByVal p_strKey As String, ByVal p_strXPath As String, ByRef p_objNav As XPathNavigator, ByVal p_blnReplace As Boolean)
        Dim l_strValue As String = ""
        Dim l_objNode As XPathNavigator = Nothing

        If p_objNav IsNot Nothing Then l_objNode = p_objNav.SelectSingleNode(p_strXPath)
        If l_objNode IsNot Nothing Then l_strValue = l_objNode.Value

        If p_blnReplace Then
            p_htValues(p_strKey) = l_strValue
        Else
            p_htValues.Add(p_strKey, l_strValue)
        End If
    End Sub

    ''' <summary>
    ''' Text of the first node p_strXPath selects from p_objNav (prefixes resolved by p_oManager),
    ''' trimmed; "" when there is none.
    ''' </summary>
    Public Function GetTagValue(ByVal p_strXPath As String, ByVal p_objNav As XPathNavigator, ByVal p_oManager As XmlNamespaceManager) As String
        Dim l_objNode As XPathNavigator
        If p_objNav Is Nothing Then Return ""
        If p_oManager Is Nothing Then
            l_objNode = p_objNav.SelectSingleNode(p_strXPath)
        Else
            l_objNode = p_objNav.SelectSingleNode(p_strXPath, p_oManager)
        End If
        If l_objNode Is Nothing Then Return ""
        Return l_objNode.Value.Trim()
    End Function

    ''' <summary>
    ''' Text escaped for an XML element or attribute.
    ''' </summary>
    Public Function XmlEncode(ByVal p_strText As String) As String
        If String.IsNullOrEmpty(p_strText) Then Return ""
        Return Security.SecurityElement.Escape(p_strText)
    End Function

    ''' <summary>
    ''' Transforms the XML file p_xmlFileName with the XSLT file p_xsltFileName into
    ''' p_OutFileName (scripts and document() allowed, as the export sheets use them).
    ''' </summary>
    Public Function XslCompiledTransformProcess(ByVal p_xsltFileName As String, ByVal p_xmlFileName As String, ByVal p_OutFileName As String) As Boolean
        Dim l_oXslt As New XslCompiledTransform()
        l_oXslt.Load(p_xsltFileName, XsltSettings.TrustedXslt, New XmlUrlResolver())
        l_oXslt.Transform(p_xmlFileName, p_OutFileName)
        Return True
    End Function
#End Region

#Region "JSON"

    ''' <summary>
    ''' XML text as JSON (root element as the single member); "" for an empty text.
    ''' </summary>
    Public Function ConvertXmlToJson(ByVal p_strXml As String) As String
        Dim l_oDoc As New XmlDocument()
        If String.IsNullOrWhiteSpace(p_strXml) Then Return ""
        l_oDoc.LoadXml(p_strXml)
        Return JsonConvert.SerializeXmlNode(l_oDoc, Newtonsoft.Json.Formatting.None)
    End Function

    ''' <summary>
    ''' Reads the JSON text p_strJson into the class the type key names. The anti-fraud providers
    ''' share class names: a bare key is a TRUSTPAIR class, a key with the prefix "SISID_" the SIS ID
    ''' class of the same name.
    ''' </summary>
    Public Function ConvertJsonToObject(ByVal p_strJson As String, ByVal p_strTypeKey As String) As Object
        Return JsonConvert.DeserializeObject(p_strJson, m_GetJsonType(p_strTypeKey))
    End Function

    ''' <summary>
    ''' JSON text of p_objData, an object of the class the type key names (see ConvertJsonToObject).
    ''' </summary>
    Public Function ConvertObjectToJson(ByVal p_strTypeKey As String, ByVal p_objData As Object) As String
        Return JsonConvert.SerializeObject(p_objData, m_GetJsonType(p_strTypeKey), New JsonSerializerSettings())
    End Function

    Private Shared Function m_GetJsonType(ByVal p_strTypeKey As String) As Type
        Select Case p_strTypeKey
            ' Banques (API de paiement)
            Case "BBVAES_TOKEN" : Return GetType(DTSCOMMONPAY.BANKAPISTRUCTURE.BBVAES_TOKEN)
            Case "BBVAES_REQUEST" : Return GetType(DTSCOMMONPAY.BANKAPISTRUCTURE.BBVAES_REQUEST)
            Case "BBVAES_RESPONSE" : Return GetType(DTSCOMMONPAY.BANKAPISTRUCTURE.BBVAES_RESPONSE)
            Case "NATIXIS_TOKEN" : Return GetType(DTSCOMMONPAY.BANKAPISTRUCTURE.NATIXIS_TOKEN)
            Case "NATIXIS_VALIDMESS" : Return GetType(DTSCOMMONPAY.BANKAPISTRUCTURE.NATIXIS_VALIDMESS)
            Case "FCS_PAYMENT_REQUEST" : Return GetType(DTSCOMMONPAY.BANKAPISTRUCTURE.FCS_PAYMENT_REQUEST)
            Case "LIST_FCS_PAYMENT_REQUEST" : Return GetType(DTSCOMMONPAY.BANKAPISTRUCTURE.LIST_FCS_PAYMENT_REQUEST)
            ' Anti-fraude TRUSTPAIR
            Case "LIST_PAYMENT_CHECKS_CREA_REQ" : Return GetType(DTSCOMMONPAY.TRUSTPAIR.LIST_PAYMENT_CHECKS_CREA_REQ)
            Case "PAYMENT_CHECKS_CREA_REQ" : Return GetType(DTSCOMMONPAY.TRUSTPAIR.PAYMENT_CHECKS_CREA_REQ)
            Case "LIST_PAYMENT_CHECKS_CREA_REP" : Return GetType(DTSCOMMONPAY.TRUSTPAIR.LIST_PAYMENT_CHECKS_CREA_REP)
            Case "PAYMENT_CHECKS_CREA_REP" : Return GetType(DTSCOMMONPAY.TRUSTPAIR.PAYMENT_CHECKS_CREA_REP)
            ' Anti-fraude SIS ID
            Case "SISID_LIST_PAYMENT_CHECKS_CREA_REQ" : Return GetType(DTSCOMMONPAY.SISID.LIST_PAYMENT_CHECKS_CREA_REQ)
            Case "SISID_PAYMENT_CHECKS_CREA_REQ" : Return GetType(DTSCOMMONPAY.SISID.PAYMENT_CHECKS_CREA_REQ)
            Case "SISID_LIST_PAYMENT_CHECKS_CREA_REP" : Return GetType(DTSCOMMONPAY.SISID.LIST_PAYMENT_CHECKS_CREA_REP)
            Case "SISID_FOLLOW_LIST_PAYMENT_CHECKS_CREA_REP" : Return GetType(DTSCOMMONPAY.SISID.FOLLOW_LIST_PAYMENT_CHECKS_CREA_REP)
            ' Serveur de signature
            Case "FRPCOMSIGNRESP" : Return GetType(DTSCOMMONPAY.FRPCOMSIGN.FRPRESP)
        End Select
        Throw New ArgumentException("Unknown JSON type key [" & p_strTypeKey & "]")
    End Function

    ''' <summary>
    ''' Text escaped for a JSON string (without the quotes around it).
    ''' </summary>
    Public Function JSONEncode(ByVal p_strText As String) As String
        Dim l_strJson As String
        If String.IsNullOrEmpty(p_strText) Then Return ""
        l_strJson = JsonConvert.ToString(p_strText)
        Return l_strJson.Substring(1, l_strJson.Length - 2)
    End Function
#End Region

#Region "Base64"

    ''' <summary>
    ''' Base64ToTxt reads back what TxtToBase64 (DTSCOMMONPAY.TOOLS) writes: UTF-8 text as base64.
    ''' </summary>
    Public Function Base64ToTxt(ByVal p_strTxt As String) As String
        If String.IsNullOrEmpty(p_strTxt) Then Return ""
        Return Encoding.UTF8.GetString(Convert.FromBase64String(p_strTxt))
    End Function

    ''' <summary>
    ''' TxtToBase64Enc and Base64ToTxtEnc make a pair for values carried in an URL: base64 with
    ''' "-" and "_" in place of "+" and "/", without the "=" padding.
    ''' </summary>
    Public Function TxtToBase64Enc(ByVal p_strTxt As String) As String
        Return TxtToBase64(p_strTxt).TrimEnd("="c).Replace("+"c, "-"c).Replace("/"c, "_"c)
    End Function

    Public Function Base64ToTxtEnc(ByVal p_strTxt As String) As String
        Dim l_strB64 As String
        If String.IsNullOrEmpty(p_strTxt) Then Return ""
        l_strB64 = p_strTxt.Replace("-"c, "+"c).Replace("_"c, "/"c)
        l_strB64 = l_strB64.PadRight(l_strB64.Length + (4 - l_strB64.Length Mod 4) Mod 4, "="c)
        Return Base64ToTxt(l_strB64)
    End Function

    ''' <summary>
    ''' JsonToBase64 and Base64ToJson make a pair: JSON text (UTF-8) as base64.
    ''' </summary>
    Public Function JsonToBase64(ByVal p_strJson As String) As String
        Return TxtToBase64(p_strJson)
    End Function

    Public Function Base64ToJson(ByVal p_strB64 As String) As String
        Return Base64ToTxt(p_strB64)
    End Function

    ''' <summary>
    ''' Identifier form of a text (hexadecimal of its UTF-8 bytes); GetIdToString reads it back.
    ''' </summary>
    Public Function GetStrToId(ByVal p_strW As String) As String
        Dim l_sb As New StringBuilder("", 256)
        If String.IsNullOrEmpty(p_strW) Then Return ""
        For Each l_byte As Byte In Encoding.UTF8.GetBytes(p_strW)
            l_sb.Append(l_byte.ToString("X2"))
        Next
        Return l_sb.ToString()
    End Function

    ''' <summary>
    ''' Text compressed with gzip (UTF-8).
    ''' </summary>
    Public Function Zip(ByVal p_strText As String) As Byte()
        Dim l_arrBytes As Byte() = Encoding.UTF8.GetBytes(If(p_strText, ""))
        Using l_oOut As New MemoryStream()
            Using l_oGzip As New GZipStream(l_oOut, CompressionMode.Compress)
                l_oGzip.Write(l_arrBytes, 0, l_arrBytes.Length)
            End Using
            Return l_oOut.ToArray()
        End Using
    End Function
#End Region

End Class
