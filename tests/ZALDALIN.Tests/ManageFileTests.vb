Imports System.IO
Imports System.Text
Imports Microsoft.Win32
Imports DTSCOMMONPAY.MANAGEFILE
Imports Xunit

''' <summary>
''' The anti-fraud bank files (ZALDALIN.MANAGEFILE): the link file made of transactions of a bank file (GenLinkFile).
''' </summary>
Public Class ManageFileTests

    <Fact>
    Public Sub GenLinkFile_LinksEachTransactionToTheLinkFile()
        Dim l_strDir As String = TestEnv.InstallPath()
        Directory.CreateDirectory(Path.Combine(l_strDir, "Common"))
        For Each l_strFile As String In New String() {"Sage.fcs.client.dll.config", "dts_editions.xml", "Common/Prepa_Mapping.xml"}
            File.WriteAllText(Path.Combine(l_strDir, l_strFile), "<x/>")
        Next
        Using l_oKey As RegistryKey = Registry.LocalMachine.CreateSubKey("SOFTWARE\RALDEVIO\Clint\Setting")
            l_oKey.SetValue("SCRIPT_PRODUCT", l_strDir & "/")
        End Using

        ' Two transfers of a CFONB 160 file of two (the whole file) and of three (a link file made by the format engine)
        For l_iNb As Integer = 2 To 3
            Dim l_strFileId As String = "ZTLINK" & l_iNb
            Dim l_strFile As String = "03".PadRight(25) & "01016" & vbCrLf & String.Concat(Enumerable.Repeat("06".PadRight(96) & "0000000000000100" & vbCrLf, l_iNb)) & "08".PadRight(102) & (l_iNb * 100).ToString("D16")
            TestEnv.Sql("INSERT INTO DTSAFBANKFILE (FILE_ID, STATUS, FMTFORMAT, FILECONTENT, VPNAME) VALUES (?, 11, 'VIR_160', ?, 'ZTLINK')", l_strFileId, ZALDALIN.LZMA.Compress(Encoding.ASCII.GetBytes(l_strFile)))
            For l_iPos As Integer = 1 To l_iNb
                TestEnv.Sql("INSERT INTO DTSAFBANKFILECP (FILE_ID, POSITION, HPNUM) VALUES (?, ?, 1)", l_strFileId, l_iPos)
            Next

            Dim l_strLinkId As String = Facades.Facade("ZALDALIN.MANAGEFILE", "ZTLINK").GenLinkFile(New List(Of ParentFileDataId) From {
                New ParentFileDataId With {.fileid = l_strFileId, .hpnum = "1", .position = 1}, New ParentFileDataId With {.fileid = l_strFileId, .hpnum = "1", .position = 2}})

            Assert.Equal(l_strLinkId & "," & l_strLinkId, TestEnv.Scalar("SELECT GROUP_CONCAT(R.REJ_FILE_ID) FROM DTSAFBANKFILEREJ R, DTSAFBANKFILE F WHERE R.FILE_ID = F.FILE_ID_CHILDOF AND F.FILE_ID = ?", l_strLinkId))
        Next
    End Sub

End Class
