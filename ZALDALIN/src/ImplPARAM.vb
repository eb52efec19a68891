' Three operations on the base URLs for the "PAYEFR" scope of the current Entity_Name: list one
' page, create one from a request value, and delete according to request references. Each opens
' its own ADO connection to Dsn_Fi with a client-side cursor. It prepares the command and
' connection through the inherited InitCommand and InitConnection, then hands the work to the
' matching BASE method. On any exception the context goes to FreeDbContext and the error is raised
' with a method-specific bracketed code; the shared WriteStackTrace flag lets only the first such
' error carry its stack trace.
Imports ADODB
Imports System
Imports System.Text
Imports DTSCOMMONPAY
Imports DTSSYNCDATA
Imports Sage.fcs.client
Public Class ImplPARAM
    Inherits BASE


    ' -----------------------------------------------------------------------------
    ' Fonction ImplLstBaseUrl
    Public Function ImplLstBaseUrl(ByVal p_strCurrentPage As String, ByVal p_strPageSize As String) As String

        Dim oConnection As Connection = New ADODB.Connection
        Dim oCommand As Command = New ADODB.Command
        Dim strBuilder As System.Text.StringBuilder = New System.Text.StringBuilder("", 4096)
        ' The result stays empty unless the listing completes, so a path that does not reach the
        ' final assignment returns an empty string.
        ImplLstBaseUrl = ""

        Try

            InitCommand(oCommand, True)
            ' Cursor location is set before Open so the connection opens with client-side cursors.
            oConnection.CursorLocation = CursorLocationEnum.adUseClient
            oConnection.Open(Dsn_Fi)

            InitConnection(oConnection)
            oCommand.ActiveConnection = oConnection

            ' The paging values are passed on unparsed as the strings received, along with
            ' Dsn_FiType.
            strBuilder.Append(MyBase.ListBaseUrl(oCommand, "PAYEFR", Entity_Name, p_strCurrentPage, p_strPageSize, Dsn_FiType))
			
            oCommand = Nothing
            oConnection.Close()
            oConnection = Nothing
			
			ImplLstBaseUrl = strBuilder.ToString()

        Catch e As System.Exception

            FreeDbContext(Nothing, oCommand, oConnection, 0)
			' WriteStackTrace is set on first use and not cleared here, so only the first failure
			' raised through these handlers appends the stack trace inside an HTML comment; later
			' ones carry just the code and message.
			If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[17100]" & e.Message & "<!--" & e.StackTrace & "-->")
            Else
                RaiseComException("[17100]" & e.Message)
            End If

        End Try

    End Function
    
	' -----------------------------------------------------------------------------
    ' Fonction ImplCreaBaseUrl
    Public Sub ImplCreaBaseUrl(ByRef p_oValues As ZALDALIN.REQUESTDATA)

	
        Dim oConnection As Connection = New ADODB.Connection
        Dim oCommand As Command = New ADODB.Command        

        Try

            InitCommand(oCommand, True)
            oConnection.CursorLocation = CursorLocationEnum.adUseClient
            oConnection.Open(Dsn_Fi)

            InitConnection(oConnection)
            oCommand.ActiveConnection = oConnection

            ' URLBASE must be present in the request: ToString on a missing value throws, which
            ' lands in the handler as error 17101.
            MyBase.CreateBaseUrl(oCommand,p_oValues("URLBASE").ToString(),"PAYEFR",Entity_Name)
            oCommand = Nothing
            oConnection.Close()
            oConnection = Nothing

        Catch e As System.Exception
            FreeDbContext(Nothing, oCommand, oConnection, 0)
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[17101]" & e.Message & "<!--" & e.StackTrace & "-->")
            Else
                RaiseComException("[17101]" & e.Message)
            End If
        End Try

    End Sub
    
    ' -----------------------------------------------------------------------------
    ' Fonction ImplDelBaseUrl
    Public Function ImplDelBaseUrl(ByRef p_oValues As ZALDALIN.REQUESTDATA) As Boolean

        Dim strRef As String = ""
        Dim strRefRmv As String = ""
        Dim strRefAll As String = ""
        Dim strRefRq As String = ""
        Dim oConnection As Connection = New ADODB.Connection
        Dim oCommand As Command = New ADODB.Command
        Dim iRowsDel As Integer = 0
        ImplDelBaseUrl = True

        Try

            InitCommand(oCommand, True)
            oConnection.CursorLocation = CursorLocationEnum.adUseClient
            oConnection.Open(Dsn_Fi)

            InitConnection(oConnection)
            oCommand.ActiveConnection = oConnection


            ' Each reference field is optional; an absent one leaves its argument as an empty
            ' string.
            If (p_oValues("NB_REF") IsNot Nothing) Then
                strRef = p_oValues("NB_REF").ToString()
            End If

            If (p_oValues("NB_REF_RMV") IsNot Nothing) Then
                strRefRmv = p_oValues("NB_REF_RMV").ToString()
            End If

            If (p_oValues("NB_REF_ALL") IsNot Nothing) Then
                strRefAll = p_oValues("NB_REF_ALL").ToString()
            End If

            If (p_oValues("NB_REF_RQ") IsNot Nothing) Then
                ' Only NB_REF_RQ is converted through Base64ToTxt before use; the other three go
                ' through as plain strings.
                strRefRq = MyBase.Base64ToTxt(p_oValues("NB_REF_RQ").ToString())
            End If

            ' The Boolean result of DeleteBaseUrl becomes the return value; iRowsDel is handed
            ' both to it and, on failure, to FreeDbContext.
            ImplDelBaseUrl = MyBase.DeleteBaseUrl(oCommand,oConnection, iRowsDel,  strRef, strRefRmv, strRefAll, strRefRq, "PAYEFR", Entity_Name)

        Catch e As System.Exception
            FreeDbContext(Nothing, oCommand, oConnection, iRowsDel)
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[17102]" & e.Message & "<!--" & e.StackTrace & "-->")
            Else
                RaiseComException("[17102]" & e.Message)
            End If
        End Try

    End Function

End Class
