''' <summary>
''' Scans a UTF-8 manuscript once and stores the text after three marker prefixes in module fields
''' for later steps. The fields are cleared first, so a book without a tag gets an empty value, and
''' a repeated tag keeps its last line.
''' </summary>
Module tagdata
    Public pubMword As String = ""  '目次タイトル
    Public pubTword As String = ""  '目次の最初の項目
    Public pubPword As String = ""  'ページタイトル

    'タグ文字列を原稿から取得する
    Public Sub getAllTags(ByVal path As String)
        Dim sr As System.IO.StreamReader
        Dim itmp As String
        pubMword = ""
        pubTword = ""
        pubPword = ""
        sr = New System.IO.StreamReader(path, System.Text.Encoding.GetEncoding("UTF-8"))
        While sr.Peek > -1
            itmp = sr.ReadLine
            Select Case sLeft(itmp, 11)
                Case "###MWORD###"
                    ' Replace removes every occurrence of the marker, not only the leading one.
                    pubMword = itmp.Replace("###MWORD###", "")
                Case "###TWORD###"
                    pubTword = itmp.Replace("###TWORD###", "")
                Case "###PWORD###"
                    pubPword = itmp.Replace("###PWORD###", "")
            End Select
        End While
        sr.Close()
        sr = Nothing
    End Sub
End Module
