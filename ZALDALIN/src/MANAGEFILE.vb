' Exposes file-management operations to COM clients through the _MANAGEFILE interface and hands
' each call to the inherited ImplMANAGEFILE methods. Clients first set the write-only properties
' for the connection string, its type, the debug flag and the user name, then call the list, edit
' and drop methods.
Option Explicit On

Imports System
Imports System.IO
Imports System.IO.Compression
Imports System.Collections.Generic
Imports System.Diagnostics
Imports System.Math
Imports System.Runtime.InteropServices
Imports System.Xml.Serialization
Imports DTSCOMMONPAY

''' <summary>
''' The fixed Guid and ProgId identify the class to COM clients, and ClassInterfaceType.None exposes
''' only the members of _MANAGEFILE.
''' </summary>
<Guid("2B9B2403-7616-478D-8FE2-C1D141893346")> _
<ClassInterface(ClassInterfaceType.None)> _
<ProgId("ZALDALIN.MANAGEFILE")> _
Public Class MANAGEFILE
    Inherits ImplMANAGEFILE
    Implements _MANAGEFILE


    ''' <summary>
    ''' COM activation needs this public parameterless constructor.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal p_objNavXmlWidget As XPath.XPathNavigator, ByVal p_strWidgetProfile As String, ByVal p_strWidgetInitCatalog As String, ByVal p_strLoggedUser As String)
        MyBase.New(p_objNavXmlWidget, p_strWidgetProfile, p_strWidgetInitCatalog, p_strLoggedUser)
    End Sub

#Region "DOWNLOAD FILE"
    ''' <summary>
    ''' COM passes the list and its parameters as Object. CType converts them to the typed list and
    ''' parameter classes that ParentList expects, and an object of another type raises
    ''' InvalidCastException.
    ''' </summary>
    Public Sub ParentLst(ByRef p_iCount As Integer, ByRef p_oListParentFile As Object, ByVal p_oParentFileParams As Object) Implements _MANAGEFILE.ParentLst
        Me.ParentList(p_iCount, CType(p_oListParentFile, List(Of DTSCOMMONPAY.MANAGEFILE.ParentFile)), CType(p_oParentFileParams, DTSCOMMONPAY.MANAGEFILE.ParentFileParams))
    End Sub

    Public Sub ParentDataLst(ByRef p_iCount As Integer, ByRef p_oListParentFileData As Object, ByVal p_oParentFileDataParams As Object) Implements _MANAGEFILE.ParentDataLst
        Me.ParentDataList(p_iCount, CType(p_oListParentFileData, List(Of DTSCOMMONPAY.MANAGEFILE.ParentFileData)), CType(p_oParentFileDataParams, DTSCOMMONPAY.MANAGEFILE.ParentFileDataParams))
    End Sub
#End Region

    Public Function Edit(ByVal p_strFileId As String, ByVal p_strWorkGrp As String) As String Implements _MANAGEFILE.Edit
        Return Me.Edition(p_strFileId, p_strWorkGrp)
    End Function

    Public Sub Drop(ByVal p_strFileId As String, ByVal p_strCause As String) Implements _MANAGEFILE.Drop
        Me.DropOut(p_strFileId, p_strCause)
    End Sub

    ''' <summary>
    ''' These setters store values on inherited state read by the Impl methods, and COM clients
    ''' cannot read them back.
    ''' </summary>
    Public WriteOnly Property DsnFi() As String Implements _MANAGEFILE.DsnFi
        Set(ByVal Value As String)
            Me.Dsn_Fi = Value
        End Set
    End Property

    Public WriteOnly Property DsnFiType() As Short Implements _MANAGEFILE.DsnFiType
        Set(ByVal Value As Short)
            Me.Dsn_FiType = Value
        End Set
    End Property

    Public WriteOnly Property DebugMode() As Boolean Implements _MANAGEFILE.DebugMode
        Set(ByVal Value As Boolean)
            Me.Debug = Value
        End Set
    End Property

    Public WriteOnly Property UserName() As String Implements _MANAGEFILE.UserName
        Set(ByVal value As String)
            Me.User_Name = value
        End Set
    End Property

End Class
