''' <summary>
''' The facades made as a COM client makes them: CreateObject of the ProgId, then the settings of the client
''' (the test database taken as Oracle, the user ALICE).
''' </summary>
Public Module ComClient

    ''' <summary>The facade of ProgId p_strProgId with the client's settings for the entity p_strEntity.</summary>
    Public Function Facade(ByVal p_strProgId As String, ByVal p_strEntity As String) As Object
        Dim l_oFacade As Object = CreateObject(p_strProgId)
        l_oFacade.EntityName = p_strEntity
        l_oFacade.DsnFi = TestEnv.Odbc
        l_oFacade.DsnFiType = 2
        l_oFacade.UserName = "ALICE"
        l_oFacade.FullUserName = "Alice Martin"
        Return l_oFacade
    End Function

    ''' <summary>ZALDALIN.PAYMENT with the client's settings: its accessors hand them to the facades they make.</summary>
    Public Function Payment(ByVal p_strEntity As String) As Object
        Dim l_oPay As Object = Facade("ZALDALIN.PAYMENT", p_strEntity)
        l_oPay.FullEntityName = p_strEntity & " entity"
        Return l_oPay
    End Function

    ''' <summary>A ZALDALIN.REQUESTDATA holding the pairs key, value, key, value ...</summary>
    Public Function Values(ByVal ParamArray p_arrPairs As String()) As Object
        Dim l_oValues As Object = CreateObject("ZALDALIN.REQUESTDATA")
        For l_iIdx As Integer = 0 To p_arrPairs.Length - 1 Step 2
            l_oValues.Add(p_arrPairs(l_iIdx), p_arrPairs(l_iIdx + 1))
        Next
        Return l_oValues
    End Function

End Module
