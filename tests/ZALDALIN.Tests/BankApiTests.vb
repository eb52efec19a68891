Imports System.IO
Imports System.Text
Imports Xunit

''' <summary>
''' Payment by bank API (ZALDALIN.BANKAPI), with the profile file of INSTALLPATH.
''' </summary>
Public Class BankApiTests

    ''' <summary>
    ''' INSTALLPATH of the test holding a dtspay_profilsapi.xml for BBVAES.
    ''' </summary>
    Private Shared Function m_InstallPath() As String
        Dim l_strDir As String = TestEnv.InstallPath()
        File.WriteAllText(Path.Combine(l_strDir, "dtspay_profilsapi.xml"),
            "<bank_list><bank><id><code>BBVAES</code><desc>BBVA</desc></id><pay><secu><test><opt>" &
            "<method>GET</method><endpoint>http://127.0.0.1:9/</endpoint><resource>otp</resource>" &
            "<parameters><param><name>back_url</name><val>http://127.0.0.1/back</val></param></parameters>" &
            "</opt></test></secu></pay></bank></bank_list>")
        Return l_strDir
    End Function

    <Fact>
    Public Sub GetOtpInfo_ReadsTheBbvaInitAnswer()
        m_InstallPath()
        Dim l_oBankApi As New ZALDALIN.BANKAPI()
        Dim l_oHeaders As Object = New ZALDALIN.REQUESTDATA()
        Dim l_strUrl As String = ""
        Dim l_strInit As String = Convert.ToBase64String(Encoding.UTF8.GetBytes("{""data"":{""token"":""TK1"",""ticket"":""TCK9""}}"))

        l_oBankApi.GetOtpInfo("BBVAES", l_strInit, l_strUrl, l_oHeaders, "NO")

        Assert.Equal("http://127.0.0.1:9/otp?ticket=TCK9&back_url=http%3A%2F%2F127.0.0.1%2Fback", l_strUrl)
        Assert.Equal("TK1", l_oHeaders("Authorization"))
    End Sub

End Class
