Imports System.IO
Imports System.Security.Cryptography.X509Certificates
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

    ''' <summary>
    ''' A Natixis instant payment to a payee of an accented name, signed with a client certificate of Mono's store
    ''' (made once as the DTS start makes its own), is taken by the bank stand-in, which checks the Digest of its body.
    ''' </summary>
    <Fact>
    Public Sub SendPayInitRequest_NatixisTakesAPayeeOfAnAccentedName()
        Dim l_strDir As String = TestEnv.InstallPath()
        Dim l_oStore As New X509Store(StoreName.My, StoreLocation.CurrentUser)
        l_oStore.Open(OpenFlags.ReadOnly)
        Dim l_oCert As X509Certificate2 = l_oStore.Certificates.Cast(Of X509Certificate2)().FirstOrDefault(Function(c) c.SerialNumber = "5A5A0000" AndAlso c.HasPrivateKey)
        l_oStore.Close()
        If l_oCert Is Nothing Then
            Dim l_strP12 As String = Path.Combine(l_strDir, "zt-natixis.p12")
            TestEnv.Exec("makecert", "-r -n ""CN=ZT Natixis"" -# 23130 -sv """ & l_strP12 & ".pvk"" -p12 """ & l_strP12 & """ zt")
            TestEnv.Exec("certmgr", "-add -c -p zt My """ & l_strP12 & """")
            l_oCert = New X509Certificate2(l_strP12, "zt")
        End If
        Dim l_strData As String = Directory.CreateDirectory(Path.Combine(l_strDir, "servers")).FullName
        File.WriteAllBytes(Path.Combine(l_strData, "zt-natixis.cer"), l_oCert.RawData)
        File.WriteAllText(Path.Combine(l_strData, "natixis.json"), "{""clients"":[{""client_id"":""fcs-natixis"",""client_secret"":""natixis-secret"",""certificate"":""zt-natixis.cer""}]}")
        Dim l_strUrl As String = TestEnv.StartServers(l_strData)
        File.WriteAllText(Path.Combine(l_strDir, "dtspay_profilsapi.xml"), File.ReadAllText(Path.Combine(TestEnv.Root, "TorsaTo.Service/config/dtspay_profilsapi.xml")) _
            .Replace("http://127.0.0.1:8096", l_strUrl).Replace("01300000", "5A5A0000").Replace("01400000", "5A5A0000"))
        Dim l_oBankApi As New ZALDALIN.BANKAPI()
        Dim l_strTrn As String = Convert.ToBase64String(Encoding.UTF8.GetBytes("{""transaction"":{""DebtorName"":""Debtor SA"",""DebtorAcctId"":""FR7630007000111234567890144""," &
            """CreditorName"":""H\u00e9l\u00e8ne Fran\u00e7ois"",""CreditorAcctId"":""FR7630006000011234567890189"",""TransactionAmount"":125.50}}"))

        Dim l_strInit As String = Encoding.UTF8.GetString(Convert.FromBase64String(l_oBankApi.SendPayInitRequest("NATIXIS", l_oBankApi.InitBankApiToken("NATIXIS"), l_strTrn, "NO")))

        Assert.Contains("""location"":""" & l_strUrl & "/natixis/payment-requests/", l_strInit)
    End Sub

End Class
