Imports System.Data.Odbc
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports Microsoft.Win32

<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Shared by the ZALDALIN tests: the test database that tests/run starts (FCS_ODBC), the INSTALLPATH
''' of the Mono file registry, and a loopback HTTP answer for the outside services.
''' </summary>
Public Module TestEnv

    ''' <summary>ODBC string of the test database (started by tests/run).</summary>
    Public ReadOnly Property Odbc As String
        Get
            Dim l_strOdbc As String = Environment.GetEnvironmentVariable("FCS_ODBC")
            If l_strOdbc Is Nothing Then Throw New InvalidOperationException("FCS_ODBC is not set: run the tests through tests/run")
            Return l_strOdbc
        End Get
    End Property

    ''' <summary>Runs an SQL statement (seed data of a test) with its parameters.</summary>
    Public Sub Sql(ByVal p_strSql As String, ParamArray p_arrValues As Object())
        Using l_oConn As New OdbcConnection(Odbc)
            l_oConn.Open()
            Using l_oCmd As OdbcCommand = m_Command(l_oConn, p_strSql, p_arrValues)
                l_oCmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>First column of the first row of a query.</summary>
    Public Function Scalar(ByVal p_strSql As String, ParamArray p_arrValues As Object()) As Object
        Using l_oConn As New OdbcConnection(Odbc)
            l_oConn.Open()
            Using l_oCmd As OdbcCommand = m_Command(l_oConn, p_strSql, p_arrValues)
                Return l_oCmd.ExecuteScalar()
            End Using
        End Using
    End Function

    Private Function m_Command(ByVal p_oConn As OdbcConnection, ByVal p_strSql As String, ByVal p_arrValues As Object()) As OdbcCommand
        Dim l_oCmd As New OdbcCommand(p_strSql, p_oConn)
        For Each l_objValue As Object In p_arrValues
            l_oCmd.Parameters.AddWithValue("p" & l_oCmd.Parameters.Count.ToString(), l_objValue)
        Next
        Return l_oCmd
    End Function

    ''' <summary>
    ''' INSTALLPATH (Mono file registry of the test run) of the data files the constructors read;
    ''' returns the folder.
    ''' </summary>
    Public Function InstallPath() As String
        Dim l_strDir As String = Path.Combine(Path.GetTempPath(), "zaldalin-tests-" & Process.GetCurrentProcess().Id.ToString())
        Directory.CreateDirectory(l_strDir)
        If Environment.GetEnvironmentVariable("MONO_REGISTRY_PATH") Is Nothing Then
            Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(l_strDir, "registry"))
        End If
        Using l_oKey As RegistryKey = Registry.LocalMachine.CreateSubKey("SOFTWARE\RALDEVIO\Common")
            l_oKey.SetValue("INSTALLPATH", l_strDir)
        End Using
        Return l_strDir
    End Function

    ''' <summary>
    ''' Answers every HTTP request on a free loopback port with p_strBody (JSON), from a background
    ''' thread, until the test run ends; returns the base URL ("http://127.0.0.1:port/").
    ''' </summary>
    Public Function Answer(ByVal p_strBody As String) As String
        Dim l_oProbe As New TcpListener(IPAddress.Loopback, 0)
        l_oProbe.Start()
        Dim l_iPort As Integer = CType(l_oProbe.LocalEndpoint, IPEndPoint).Port
        l_oProbe.Stop()
        Dim l_strUrl As String = "http://127.0.0.1:" & l_iPort.ToString() & "/"
        Dim l_oListener As New HttpListener()
        l_oListener.Prefixes.Add(l_strUrl)
        l_oListener.Start()
        Dim l_oThread As New Thread(Sub()
                                        Dim l_arrBody As Byte() = Encoding.UTF8.GetBytes(p_strBody)
                                        Do
                                            Dim l_oCtx As HttpListenerContext = l_oListener.GetContext()
                                            l_oCtx.Response.KeepAlive = False
                                            l_oCtx.Response.ContentType = "application/json; charset=utf-8"
                                            l_oCtx.Response.ContentLength64 = l_arrBody.Length
                                            l_oCtx.Response.OutputStream.Write(l_arrBody, 0, l_arrBody.Length)
                                            l_oCtx.Response.Close()
                                        Loop
                                    End Sub)
        l_oThread.IsBackground = True
        l_oThread.Start()
        Return l_strUrl
    End Function

End Module
