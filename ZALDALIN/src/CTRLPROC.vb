Imports System
Imports System.Runtime.InteropServices
Imports System.Data.SqlClient
Imports DTSCOMMONPAY

''' <summary>
''' COM wrapper exposing one count and two write-only settings. CountInactive returns
''' ImplCountInactive's Integer unchanged, and DsnFi and DsnFiType store into the inherited Dsn_Fi
''' and Dsn_FiType fields.
''' </summary>
<Guid("A2E396BA-A9A8-4657-AD2A-E9BA75383E20"), ClassInterface(ClassInterfaceType.None), ProgId("ZALDALIN.CTRLPROC")> Public Class CTRLPROC
    Inherits ImplCTRLPROC
    Implements _CTRLPROC

    Public Function CountInactive() As Integer Implements _CTRLPROC.CountInactive
        Return ImplCountInactive()
    End Function

    Public WriteOnly Property DsnFi As String Implements _CTRLPROC.DsnFi
        Set(value As String)
            Dsn_Fi = value
        End Set
    End Property

    Public WriteOnly Property DsnFiType As Short Implements _CTRLPROC.DsnFiType
        Set(value As Short)
            Dsn_FiType = value
        End Set
    End Property

End Class
