Imports System.Runtime.InteropServices

''' <summary>
''' The payment facades as a COM client makes them (CreateObject of the ProgId: the class whose ProgId fits) and
''' sets them: entity, the ODBC string of the test database as DsnFi, the Oracle branch (DsnFiType 2), the user.
''' </summary>
Public Module Facades

    Public Const USER As String = "ZTUSER"

    Public Function Facade(ByVal p_strProgId As String, ByVal p_strEntity As String) As Object
        Dim l_oType As Type = Array.Find(GetType(ZALDALIN.BATCH).Assembly.GetTypes(),
            Function(t) Array.Exists(t.GetCustomAttributes(GetType(ProgIdAttribute), False), Function(a) CType(a, ProgIdAttribute).Value = p_strProgId))
        Dim l_oFacade As Object = Activator.CreateInstance(l_oType)
        For Each l_arrSetting As Object() In New Object()() {New Object() {"EntityName", p_strEntity}, New Object() {"DsnFi", TestEnv.Odbc},
                                                             New Object() {"DsnFiType", 2}, New Object() {"UserName", USER}, New Object() {"FullUserName", "Test user"}}
            If l_oType.GetProperty(CStr(l_arrSetting(0))) IsNot Nothing Then CallByName(l_oFacade, CStr(l_arrSetting(0)), CallType.Let, l_arrSetting(1))
        Next
        Return l_oFacade
    End Function

    ''' <summary>A REQUESTDATA of the given keys and values.</summary>
    Public Function Values(ParamArray p_arrPairs As Object()) As Object
        Dim l_oValues As Object = New ZALDALIN.REQUESTDATA()
        For l_iI As Integer = 0 To p_arrPairs.Length - 1 Step 2
            l_oValues.Add(p_arrPairs(l_iI), p_arrPairs(l_iI + 1))
        Next
        Return l_oValues
    End Function

End Module
