' Counts the DTSPAYPROC rows whose STATUS is 0 by running a COUNT query through a client-side ADO
' connection opened on Dsn_Fi, and returns 0 when no row is read. Errors are passed to
' RaiseComException with code 20001.
Imports ADODB
Imports System.Text

Public Class ImplCTRLPROC
    Inherits ZALDALIN.BASE

    Public Function ImplCountInactive() As Integer
        '********************************************************************************************************
        ' Purpose        : Compte les échéances en statut off line
        ' Date           : 
        ' Inputs         :        
        ' Outputs        : 
        ' Return         : 
        '********************************************************************************************************
        ' Date           : 
        ' Revision       : 
        '********************************************************************************************************

        Dim l_strSQL As StringBuilder = New StringBuilder("", 256)
        Dim l_cnDBConnect As Connection = New Connection
        Dim l_cmCommand As Command = New Command

        Dim l_rs As Recordset = Nothing

        ' The result stays 0 if the recordset has no row or if an exception occurs before CNT is
        ' read.
        ImplCountInactive = 0

        Try

            InitCommand(l_cmCommand, True)

            ' This is set before Open so that the recordset returned by the command uses a
            ' client-side cursor.
            l_cnDBConnect.CursorLocation = CursorLocationEnum.adUseClient
            l_cnDBConnect.Open(Dsn_Fi)
            InitConnection(l_cnDBConnect)

            l_cmCommand.ActiveConnection = l_cnDBConnect

            'on compte toutes les échéances DTSPAYPROC en statut off line
            l_strSQL.Append("SELECT COUNT(*) AS CNT FROM DTSPAYPROC ")
            l_strSQL.Append("WHERE STATUS = 0")

            l_cmCommand.CommandText = l_strSQL.ToString
            l_rs = l_cmCommand.Execute()

            ' An aggregate COUNT(*) gives one row even for an empty table (CNT = 0), so the EOF
            ' test only guards against a missing row.
            If Not l_rs.EOF Then

                ImplCountInactive = CInt(l_rs.Fields("CNT").Value)
            End If

            l_rs.Close()
            l_rs = Nothing
            l_cmCommand = Nothing
            l_cnDBConnect.Close()
            l_cnDBConnect = Nothing

            ' Exit Function inside Try still runs the Finally block, so l_strSQL is released on
            ' the success path too.
            Exit Function

        Catch e As Exception
            '***** ERROR *****
            FreeDbContext(l_rs, l_cmCommand, l_cnDBConnect, 0)
            ' WriteStackTrace is set to True on its first use, so only that error carries the
            ' stack trace inside an HTML comment; once it is True, errors carry only the message.
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[20001]" & e.Message & "<!--" & e.StackTrace & "-->")
            Else
                RaiseComException("[20001]" & e.Message)
            End If
        Finally
            l_strSQL = Nothing
        End Try
    End Function
End Class
