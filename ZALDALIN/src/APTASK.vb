Imports System
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices
Imports DTSCOMMONPAY
Imports Microsoft.VisualBasic
Imports Sage.fcs.client
Imports System.Xml.XPath

''' <summary>
''' COM wrapper for task operations. Every _APTASK member here forwards to an inherited Impl method,
''' changing arguments only through the REQUESTDATA casts and the CInt conversion noted below.
''' </summary>
<Guid("8A587D30-B65B-44CF-9A8F-E0491AC2696A"), ClassInterface(ClassInterfaceType.None), ProgId("ZALDALIN.APTASK")> Public Class APTASK
    Inherits ImplAPTASK
    Implements _APTASK

    Public Function SortTask(p_strIdAp As String, p_strPos As String, p_strUpOrDown As String) As Boolean Implements ZALDALIN._APTASK.SortTask
        Return ImplSortTask(p_strIdAp, p_strPos, p_strUpOrDown)
    End Function

    ''' <summary>
    ''' Paging values arrive as strings and are passed on unparsed; no pattern check is made at this
    ''' layer.
    ''' </summary>
    Public Function LstTasks(p_strCurrentPage As String, p_strPageSize As String, p_strIdAp As String) As String Implements ZALDALIN._APTASK.LstTasks
        Return ImplLstTasks(p_strCurrentPage, p_strPageSize, p_strIdAp)
    End Function

    Public Function ViewTask(p_strCmd As String, ByRef p_arrValues As Object) As String Implements ZALDALIN._APTASK.ViewTask
        ' The Object must be a REQUESTDATA or Nothing, otherwise the cast throws
        ' InvalidCastException. The cast produces a temporary, so ByRef does not let the Impl
        ' method swap the caller's object; DelTask and ModTask behave the same way.
        Return ImplViewTask(p_strCmd, CType(p_arrValues, REQUESTDATA))
    End Function

    Public Function DelTask(ByRef p_arrValues As Object) As Boolean Implements ZALDALIN._APTASK.DelTask
        Return ImplDelTask(CType(p_arrValues, REQUESTDATA))
    End Function

    Public Function ModTask(ByRef p_arrValues As Object) As Boolean Implements ZALDALIN._APTASK.ModTask
        Return ImplModTask(CType(p_arrValues, REQUESTDATA))
    End Function

    Public Function CreateTask(ByRef p_arrValues As Object) As Integer Implements ZALDALIN._APTASK.CreateTask
        ' CInt converts ImplCreateTask's result to the Integer the interface declares. A value
        ' beyond Integer range raises OverflowException, and a fractional numeric value is rounded
        ' to the nearest even integer.
        Return CInt(ImplCreateTask(CType(p_arrValues, REQUESTDATA)))
    End Function

    ''' <summary>
    ''' Write-only, like the other properties: values go into inherited fields and cannot be read
    ''' back by clients.
    ''' </summary>
    Public WriteOnly Property EntityName As String Implements ZALDALIN._APTASK.EntityName
        Set(value As String)
            Entity_Name = value
        End Set
    End Property
    Public WriteOnly Property UserName As String Implements ZALDALIN._APTASK.UserName
        Set(value As String)
            User_Name = value
        End Set
    End Property
    Public WriteOnly Property DsnFi As String Implements ZALDALIN._APTASK.DsnFi
        Set(value As String)
            Dsn_Fi = value
        End Set
    End Property
    Public WriteOnly Property DbTO As Integer Implements ZALDALIN._APTASK.DbTO
        Set(value As Integer)
            Db_To = value
        End Set
    End Property
    Public WriteOnly Property DbSessionInstructions As String Implements ZALDALIN._APTASK.DbSessionInstructions
        Set(value As String)
            DbSession_Instructions = value
        End Set
    End Property

End Class
