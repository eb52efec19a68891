Imports Xunit

''' <summary>PARAMETERS.DelBaseUrl as a COM client calls it: the ticked base URLs of the entity are deleted.</summary>
Public Class ParamDelBaseUrlTests

    <Fact>
    Public Sub DelBaseUrl_DeletesTheTickedUrlsAndAnswersTrue()
        For Each l_strUrl As String In New String() {"http://127.0.0.1/x", "http://127.0.0.1/y", "http://127.0.0.1/z"}
            TestEnv.Sql("INSERT INTO URL (URLBASE, SERVICE, VPNAME) VALUES (?, 'PAYEFR', 'ZTDELURL')", l_strUrl)
        Next
        Dim l_strIds As String = ""
        For Each l_strUrl As String In New String() {"http://127.0.0.1/x", "http://127.0.0.1/z"}
            l_strIds &= "&ref=" & TestEnv.Scalar("SELECT IDURL FROM URL WHERE URLBASE = ? AND VPNAME = 'ZTDELURL'", l_strUrl).ToString()
        Next
        Dim l_oParam As Object = Facades.Facade("ZALDALIN.PARAMETERS", "ZTDELURL")

        Assert.True(l_oParam.DelBaseUrl(Facades.Values("NB_REF", l_strIds)))

        Assert.Equal("http://127.0.0.1/y", TestEnv.Scalar("SELECT GROUP_CONCAT(URLBASE) FROM URL WHERE VPNAME = 'ZTDELURL'"))
    End Sub

End Class
