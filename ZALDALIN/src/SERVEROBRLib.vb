Imports System.IO
Imports System.Text
Imports System.Xml.XPath

Namespace SERVEROBRLib

    ''' <summary>
    ''' Reads a large XML file element by element without loading it: the number of elements of a
    ''' name, then each of them as XML text, one after the other.
    ''' </summary>
    Public Class FastXmlFile

#Region "Variables membres"
        Private m_strFile As String = Nothing
        Private m_objReader As XmlReader = Nothing
        Private m_strTag As String = Nothing
        Private m_strHeader As String = ""
#End Region

#Region "Methodes publiques"
        ''' <summary>
        ''' Opens the file p_strFile; its XML declaration becomes the header.
        ''' </summary>
        Public Sub SetDoc(ByVal p_strFile As String)
            CloseDoc()
            m_strFile = p_strFile
            m_strHeader = ""
            Using l_objReader As XmlReader = m_CreateReader()
                If l_objReader.Read() AndAlso l_objReader.NodeType = XmlNodeType.XmlDeclaration Then
                    m_strHeader = "<?xml " & l_objReader.Value & "?>"
                End If
            End Using
        End Sub

        ''' <summary>
        ''' Number of elements named p_strTag; -1 when the file holds no element at all.
        ''' </summary>
        Public Function GetNumberofXMLTag(ByVal p_strTag As String) As Integer
            Dim l_iCount As Integer = 0
            Dim l_blnRoot As Boolean = False

            If New FileInfo(m_strFile).Length = 0 Then Return -1
            Using l_objReader As XmlReader = m_CreateReader()
                While l_objReader.Read()
                    If l_objReader.NodeType = XmlNodeType.Element Then
                        l_blnRoot = True
                        If l_objReader.LocalName = p_strTag Then l_iCount += 1
                    End If
                End While
            End Using

            Return If(l_blnRoot, l_iCount, -1)
        End Function

        ''' <summary>
        ''' XML text of the first element named p_strTag, "" when there is none; NextXMLValue gives
        ''' the following ones.
        ''' </summary>
        Public Function FirstXMLValue(ByVal p_strTag As String) As Object
            If m_objReader IsNot Nothing Then m_objReader.Close()
            m_objReader = m_CreateReader()
            m_strTag = p_strTag
            If Not m_objReader.ReadToFollowing(p_strTag) Then Return ""
            Return m_objReader.ReadOuterXml()
        End Function

        ''' <summary>
        ''' XML text of the next element of the name given to FirstXMLValue, "" after the last one.
        ''' </summary>
        Public Function NextXMLValue() As Object
            If m_objReader Is Nothing OrElse m_objReader.EOF Then Return ""
            ' ReadOuterXml leaves the reader on the node after the element, which may already be
            ' the next one.
            If Not (m_objReader.NodeType = XmlNodeType.Element AndAlso m_objReader.LocalName = m_strTag) Then
                If Not m_objReader.ReadToFollowing(m_strTag) Then Return ""
            End If
            Return m_objReader.ReadOuterXml()
        End Function

        ''' <summary>
        ''' XML declaration of the file ("" when it has none).
        ''' </summary>
        Public Function XMLHeader() As Object
            Return m_strHeader
        End Function

        ''' <summary>
        ''' Attributes of the first element named p_strTag, as written in XML (name="value" ...);
        ''' "" when it has none.
        ''' </summary>
        Public Function FirstAttributesValue(ByVal p_strTag As String) As String
            Dim l_sb As New StringBuilder("", 256)
            Using l_objReader As XmlReader = m_CreateReader()
                If l_objReader.ReadToFollowing(p_strTag) AndAlso l_objReader.MoveToFirstAttribute() Then
                    Do
                        If l_sb.Length > 0 Then l_sb.Append(" ")
                        l_sb.Append(l_objReader.Name) : l_sb.Append("=""")
                        l_sb.Append(Security.SecurityElement.Escape(l_objReader.Value))
                        l_sb.Append("""")
                    Loop While l_objReader.MoveToNextAttribute()
                End If
            End Using
            Return l_sb.ToString()
        End Function

        ''' <summary>
        ''' Sets the text of the element p_strPath ("/GrpHdr/CtrlSum", from the root of the block,
        ''' names without prefix) of the XML block p_strBlock, and returns the block.
        ''' </summary>
        Public Function ModifyBlock(ByVal p_strBlock As String, ByVal p_strPath As String, ByVal p_strValue As String) As String
            Dim l_objDoc As New XmlDocument()
            Dim l_sbXPath As New StringBuilder("", 128)
            Dim l_objNode As XmlNode

            l_objDoc.PreserveWhitespace = True
            l_objDoc.LoadXml(p_strBlock)
            For Each l_strName As String In p_strPath.Split("/"c)
                If l_strName = "" Then Continue For
                l_sbXPath.Append("/*[local-name()='") : l_sbXPath.Append(l_strName) : l_sbXPath.Append("']")
            Next
            l_objNode = l_objDoc.SelectSingleNode(l_sbXPath.ToString())
            If l_objNode Is Nothing Then Return p_strBlock
            l_objNode.InnerText = p_strValue
            Return l_objDoc.DocumentElement.OuterXml
        End Function

        Public Sub CloseDoc()
            If m_objReader IsNot Nothing Then
                m_objReader.Close()
                m_objReader = Nothing
            End If
        End Sub
#End Region

#Region "Methodes privees"
        Private Function m_CreateReader() As XmlReader
            Dim l_objSettings As New XmlReaderSettings()
            l_objSettings.DtdProcessing = DtdProcessing.Ignore
            l_objSettings.IgnoreComments = True
            Return XmlReader.Create(m_strFile, l_objSettings)
        End Function
#End Region

    End Class

    ''' <summary>
    ''' ISO 4217 currencies: the shared list of DTSCOMMONPAY.
    ''' </summary>
    Public Class Currency

        Private m_objCurrency As New DTSCOMMONPAY.SERVEROBRLib.Currency()

        ''' <summary>
        ''' The amount with the decimals of its currency, "." as separator.
        ''' </summary>
        Public Function FormatIsoAmount(ByVal p_strCurrency As String, ByVal p_dblAmount As Double) As String
            Return m_objCurrency.FormatIsoAmount(p_strCurrency, p_dblAmount)
        End Function

        ''' <summary>
        ''' The currencies as HTML options, named in the language of the locale.
        ''' </summary>
        Public Function GetIsoSmallHtmlList(ByVal p_iLcid As Integer) As String
            Return m_objCurrency.GetIsoSmallHtmlList(p_iLcid)
        End Function

    End Class

    ''' <summary>
    ''' Bank accounts.
    ''' </summary>
    Public Class Account

        ''' <summary>
        ''' IBAN check digits of an account (see TOOLS.GetIBANKeyAccount).
        ''' </summary>
        Public Function GetIBANKeyAccount(ByVal p_strAccount As String, ByVal p_strCountry As String, ByVal p_strBic As String) As String
            Return New TOOLS().GetIBANKeyAccount(p_strAccount, p_strCountry, p_strBic)
        End Function

    End Class

End Namespace
