Imports System.IO
Imports SharpCompress.Compressors.LZMA

''' <summary>
''' LZMA blobs of the bank files (column FILECONTENT ...), in the "LZMA alone" layout: the five
''' bytes of the coder properties, the size of the data on eight bytes (little-endian), then the
''' compressed data. The coder is the one of the SharpCompress package.
''' </summary>
Public Module LZMA

    ''' <summary>
    ''' Compresses p_arrData.
    ''' </summary>
    Public Function Compress(ByVal p_arrData As Byte()) As Byte()
        Dim l_arrProps As Byte()
        Dim l_arrBody As Byte()

        Using l_oBody As New MemoryStream()
            Using l_oLzma As New LzmaStream(New LzmaEncoderProperties(), False, l_oBody)
                l_arrProps = l_oLzma.Properties
                l_oLzma.Write(p_arrData, 0, p_arrData.Length)
            End Using
            l_arrBody = l_oBody.ToArray()
        End Using

        Using l_oOut As New MemoryStream()
            l_oOut.Write(l_arrProps, 0, 5)
            l_oOut.Write(BitConverter.GetBytes(CLng(p_arrData.Length)), 0, 8)
            l_oOut.Write(l_arrBody, 0, l_arrBody.Length)
            Return l_oOut.ToArray()
        End Using
    End Function

    ''' <summary>
    ''' Decompresses p_arrData into the file p_strFileName (created or replaced).
    ''' </summary>
    Public Sub Decompress(ByVal p_arrData As Byte(), ByVal p_strFileName As String)
        Dim l_arrProps(4) As Byte
        Dim l_lngSize As Long

        Array.Copy(p_arrData, 0, l_arrProps, 0, 5)
        l_lngSize = BitConverter.ToInt64(p_arrData, 5)

        Using l_oIn As New MemoryStream(p_arrData, 13, p_arrData.Length - 13)
            Using l_oLzma As New LzmaStream(l_arrProps, l_oIn, p_arrData.Length - 13, l_lngSize)
                Using l_oOut As New FileStream(p_strFileName, FileMode.Create, FileAccess.Write)
                    l_oLzma.CopyTo(l_oOut)
                End Using
            End Using
        End Using
    End Sub

End Module
