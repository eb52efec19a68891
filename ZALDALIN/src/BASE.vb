Imports System
Imports System.Data.SqlClient
Imports System.Data
Imports System.Threading
Imports System.Runtime.InteropServices
Imports DTSCOMMONPAY
Imports DTSSYNCDATA
Imports System.Xml.XPath
Imports System.Text.RegularExpressions
Imports Microsoft.VisualBasic
Imports Microsoft.Win32
Imports Sage.fcs.client
Imports SevenZip

Public Class BASE
    Inherits TOOLS

    ' Sempaphore:
    Public Shared g_Semaphore As Semaphore = Nothing

    ' Variables membres:
    Protected m_strVpName As String = Nothing
    Protected m_strVuName As String = Nothing
    Protected m_strDSNApp As String = Nothing
    Protected m_strDSNFi As String = Nothing
    Protected m_strCPName As String = Nothing

    Protected m_strFullVuName As String = Nothing
    Protected m_strFullVpName As String = Nothing
    Protected m_strTypeImp As String = Nothing
    Protected m_strImpConfigFile As String = Nothing
    Protected m_strModeConfigFile As String = Nothing
    Protected m_strServiceName As String = Nothing
    Protected m_blnAdministratingPrivilege As Boolean = False
    Protected m_blnValidatingPrivilege As Boolean = False

    Protected m_objDocXmlImpConfigFile As XPathDocument = Nothing
    Protected m_objNavXmlImpConfigFile As XPathNavigator = Nothing
    Protected m_objDocXmlModeConfigFile As XPathDocument = Nothing
    Protected m_objNavXmlModeConfigFile As XPathNavigator = Nothing

    Protected m_blnWriteStackTrace As Boolean = False
    Protected m_strFuncName As String = Nothing
    Protected m_strExpModExpField As String = Nothing

    Protected m_iDbTo As Integer = 600
    Protected m_strDbSessionInstructions As String = Nothing

    Protected m_blnGenRpt As Boolean = False
    Protected m_strIdJob As String = Nothing
    Protected m_blnDebug As Boolean = False
    ' Variables membres (noms fic infra)
    Protected m_strPaySendFilePostGen As String = Nothing
    Protected m_strWorkGroup As String = Nothing
    Protected m_strPayFlowMode As String = "NONE"

    ' Constructeur de la classe:
    Public Sub New()
        MyBase.New()
        TIMEOUT = m_iDbTo * 1000
        If (g_Semaphore Is Nothing) Then
            Dim objSemaphore As New Semaphore(1, 1)
            If Not (Interlocked.CompareExchange(g_Semaphore, objSemaphore, Nothing) Is Nothing) Then
                objSemaphore.Close()
            End If
        End If
    End Sub

    ' Methodes publiques:
    Public Sub RaiseComException(p_strErrDesc As String)

        Dim objSwitchApException As New ApplicationException(p_strErrDesc)

        If m_blnDebug Then
            Console.WriteLine("RaiseComException : [{0}]", p_strErrDesc)
        End If

        Trace.TraceInformation("RaiseComException : [{0}]", p_strErrDesc)

        Throw objSwitchApException

    End Sub

    Public Property PaySendFilePostGen As String
        Set(value As String)
            m_strPaySendFilePostGen = value
        End Set

        Get
            Return m_strPaySendFilePostGen
        End Get
    End Property

    Public Property PayFlowMd As String
        Set(value As String)
            m_strPayFlowMode = value
        End Set

        Get
            Return m_strPayFlowMode
        End Get
    End Property

    Public Property Debug As Boolean
        Set(value As Boolean)
            m_blnDebug = value
        End Set

        Get
            Return m_blnDebug
        End Get
    End Property

    Public Property Work_Group As String
        Set(value As String)
            m_strWorkGroup = value
        End Set

        Get
            Return m_strWorkGroup
        End Get
    End Property

    Public Property Function_Name As String
        Set(value As String)
            m_strFuncName = value
        End Set

        Get
            Return m_strFuncName
        End Get
    End Property

    Public Property Entity_Name As String
        Set(value As String)
            m_strVpName = value
        End Set

        Get
            Return m_strVpName
        End Get
    End Property
    Public Property Id_Job As String
        Set(value As String)
            m_strIdJob = value
        End Set

        Get
            Return m_strIdJob
        End Get
    End Property

    Public Property Entity_Type As Short
        Set(value As Short)
            m_iVpNameType = value
        End Set

        Get
            Return m_iVpNameType
        End Get
    End Property
    Public Property User_Name As String
        Set(value As String)
            m_strVuName = value
        End Set

        Get
            Return m_strVuName
        End Get
    End Property

    Public Property Dsn_Fi As String
        Set(value As String)
            m_strDSNFi = value
        End Set

        Get
            Return m_strDSNFi
        End Get
    End Property

    Public Property Dsn_App As String
        Set(value As String)
            m_strDSNApp = value
        End Set

        Get
            Return m_strDSNApp
        End Get
    End Property

    Public Property Dsn_FiType As Short
        Set(value As Short)
            m_iDsnFiType = value
        End Set

        Get
            Return m_iDsnFiType
        End Get
    End Property

    Public Property FullUser_Name As String
        Get
            Return m_strFullVuName
        End Get
        Set(value As String)
            m_strFullVuName = value
        End Set
    End Property

    Public Property FullEntity_Name As String
        Get
            Return m_strFullVpName
        End Get
        Set(value As String)
            m_strFullVpName = value
        End Set
    End Property

    Public Property Service_Name As String
        Get
            Return m_strServiceName
        End Get
        Set(value As String)
            m_strServiceName = value
        End Set
    End Property
    Public Property Validating_Privilege As Boolean
        Get
            Return m_blnValidatingPrivilege
        End Get
        Set(value As Boolean)
            m_blnValidatingPrivilege = value
        End Set
    End Property
    Public Property Administrating_Privilege As Boolean
        Get
            Return m_blnAdministratingPrivilege
        End Get
        Set(value As Boolean)
            m_blnAdministratingPrivilege = value
        End Set
    End Property

    Public Property Type_Imp As String
        Get
            Return m_strTypeImp
        End Get
        Set(value As String)

            If (String.Compare(value.ToString(), "M") = 0 Or String.Compare(value.ToString(), "A") = 0) Then
                m_strTypeImp = value
            Else
                RaiseComException(" [ 0001 ] This property admit only two values M : Manual Or A : Automatic ")
            End If

        End Set

    End Property

    Public Property Imp_ConfigFile As String
        Get
            Return m_strImpConfigFile
        End Get
        Set(value As String)

            m_strImpConfigFile = value

            If Not (String.IsNullOrEmpty(m_strImpConfigFile)) Then
                m_objDocXmlImpConfigFile = New XPathDocument(m_strImpConfigFile)
                m_objNavXmlImpConfigFile = m_objDocXmlImpConfigFile.CreateNavigator()
            End If

        End Set

    End Property

    Public Property Mode_ConfigFile As String
        Get
            Return m_strModeConfigFile
        End Get
        Set(value As String)

            m_strModeConfigFile = value

            If Not (String.IsNullOrEmpty(m_strModeConfigFile)) Then
                m_objDocXmlModeConfigFile = New XPathDocument(m_strModeConfigFile)
                m_objNavXmlModeConfigFile = m_objDocXmlModeConfigFile.CreateNavigator()
            End If

        End Set
    End Property

    Public Property Exp_ModExpField As String
        Get
            Return m_strExpModExpField
        End Get
        Set(value As String)
            m_strExpModExpField = value
        End Set
    End Property

    Public ReadOnly Property NavXmlImpConfigFile As XPathNavigator
        Get
            Return m_objNavXmlImpConfigFile
        End Get
    End Property

    Public ReadOnly Property NavXmlModeConfigFile As XPathNavigator
        Get
            Return m_objNavXmlModeConfigFile
        End Get
    End Property

    Public Property WriteStackTrace As Boolean
        Get
            Return m_blnWriteStackTrace
        End Get
        Set(value As Boolean)
            m_blnWriteStackTrace = value
        End Set
    End Property

    Public WriteOnly Property Db_To As Integer
        Set(value As Integer)
            m_iDbTo = value
            TIMEOUT = m_iDbTo * 1000
        End Set
    End Property

    Public WriteOnly Property DbSession_Instructions As String
        Set(value As String)
            m_strDbSessionInstructions = value
        End Set
    End Property

    Public Property CP_Type As Short
        Set(value As Short)
            m_iCPType = value
        End Set

        Get
            Return m_iCPType
        End Get
    End Property

    Public Property CP_Name As String
        Set(value As String)
            m_strCPName = value
        End Set
        Get
            Return m_strCPName
        End Get

    End Property

    Public Property Gen_Rpt As Boolean
        Set(value As Boolean)
            m_blnGenRpt = value
        End Set
        Get
            Return m_blnGenRpt
        End Get
    End Property

    Public Sub InitConnection(ByRef p_oConn As ADODB.Connection)

        If Not (String.IsNullOrEmpty(m_strDbSessionInstructions)) Then

            Dim iNbOfInstruction As Integer
            Dim arrOfInstructions As String() = m_strDbSessionInstructions.Split(Convert.ToChar(10))

            For iNbOfInstruction = 0 To arrOfInstructions.Length - 1
                If Not (String.IsNullOrEmpty(arrOfInstructions(iNbOfInstruction).Trim())) Then
                    p_oConn.Execute(arrOfInstructions(iNbOfInstruction).Trim())
                End If
            Next
        End If

    End Sub

    Public Function AddExtraParameters(p_strConnString As String) As String

        Dim strConnString As String
        Dim strExtraParams As String = ""

        strConnString = p_strConnString

        Dim objRegistryKey As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\RALDEVIO\Common")

        If Not (objRegistryKey Is Nothing) Then
            Dim objExtraParams As Object = objRegistryKey.GetValue("AddExtraParameters")

            If Not (objExtraParams Is Nothing) Then
                strExtraParams = objExtraParams.ToString()
            End If

            objRegistryKey.Close()
        End If

        If Me.Dsn_FiType = 1 AndAlso strExtraParams = "" Then
            strExtraParams = "MARS Connection=True;"
        End If

        If strExtraParams = "NOT PROVIDED" Then
            strExtraParams = ""
        End If
        If Not strExtraParams = "" Then
            If String.Compare(strConnString.Substring(strConnString.Length - 1, 1), ";") = 0 Then
                strConnString = strConnString + strExtraParams
            Else
                strConnString = strConnString + ";" + strExtraParams
            End If

        End If

        Return strConnString

    End Function

    Public Sub InitCommand(ByRef p_oCmd As ADODB.Command, Optional p_blnPrepared As Boolean = True)

        p_oCmd.CommandTimeout = m_iDbTo
        p_oCmd.Prepared = p_blnPrepared

    End Sub

    Public Sub FreeDbContext(ByRef p_oRs As ADODB.Recordset, ByRef p_oCmd As ADODB.Command, ByRef p_oConn As ADODB.Connection, Optional p_iTrans As Integer = 0)

        If Not (p_oRs Is Nothing) Then

            If (p_oRs.State = ADODB.ObjectStateEnum.adStateOpen) Then
                p_oRs.Close()
            End If

            p_oRs = Nothing

        End If

        If Not (p_oCmd Is Nothing) Then
            p_oCmd = Nothing
        End If

        If Not (p_oConn Is Nothing) Then

            If (p_oConn.State = ADODB.ObjectStateEnum.adStateOpen) Then
                If Not (p_iTrans = 0) Then
                    p_oConn.RollbackTrans()
                End If
                p_oConn.Close()
            End If

            p_oConn = Nothing

        End If

    End Sub

    Public Sub CtrlParam(p_strValue As String, p_strRegExp As String, Optional p_strError As String = "")
        Dim objRegExp As New Regex(p_strRegExp, RegexOptions.IgnoreCase)

        If ((objRegExp.Match(p_strValue)).Success = False) Then
            Me.RaiseComException(If(String.IsNullOrEmpty(p_strError), "Invalid Parameter", p_strError))
        End If

    End Sub

End Class
