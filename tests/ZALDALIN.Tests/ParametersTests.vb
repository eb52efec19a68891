Imports Xunit

''' <summary>
''' Settings of the payments (ZALDALIN.PARAMETERS): the base URLs of the entity, on the test database
''' taken as Oracle (DsnFiType 2).
''' </summary>
Public Class ParametersTests

    <Fact>
    Public Sub LstBaseUrl_GivesOnePageOfTheUrlsOfTheEntity()
        For Each l_strUrl As String In New String() {"http://127.0.0.1/a", "http://127.0.0.1/b", "http://127.0.0.1/c", "http://127.0.0.1/d", "http://127.0.0.1/e"}
            TestEnv.Sql("INSERT INTO URL (URLBASE, SERVICE, VPNAME) VALUES (?, 'PAYEFR', 'ZTPARAM')", l_strUrl)
        Next
        TestEnv.Sql("INSERT INTO URL (URLBASE, SERVICE, VPNAME) VALUES ('http://127.0.0.1/other', 'PAYEFR', 'ZTOTHER')")
        Dim l_oParam As New ZALDALIN.PARAM()
        l_oParam.DsnFi = TestEnv.Odbc
        l_oParam.DsnFiType = 2
        l_oParam.EntityName = "ZTPARAM"

        Dim l_strXml As String = l_oParam.LstBaseUrl("2", "2")

        Assert.StartsWith("<pagination><pagesize>2</pagesize><numelmt>5</numelmt><maxpages>3</maxpages><currentpage>2</currentpage></pagination><lsturl>", l_strXml)
        Assert.Matches("^[^]]*<url><!\[CDATA\[http://127.0.0.1/c\]\]></url></row><row><id>\d+</id><url><!\[CDATA\[http://127.0.0.1/d\]\]></url></row></lsturl>$", l_strXml.Substring(l_strXml.IndexOf("<lsturl>")))
    End Sub

End Class
