Imports System.IO
Imports Ionic.Zip
Imports System.Text

Module arieler02
''' <summary>
''' Tells whether filePath resolves to a place under baseFolder, comparing full paths without regard
''' to case. The separator is appended first so a sibling folder that shares a prefix fails: with
''' base C:\w\images, the file C:\w\images2\a.png does not start with C:\w\images\ and returns
''' False, and C:\w\images\..\x.png normalizes to C:\w\x.png and also returns False.
''' </summary>
Private Function IsInFolder(ByVal baseFolder As String, ByVal filePath As String) As Boolean
    Dim basePath As String = System.IO.Path.GetFullPath(baseFolder)
    If Not basePath.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString()) Then
        basePath = basePath & System.IO.Path.DirectorySeparatorChar
    End If
    Return System.IO.Path.GetFullPath(filePath).StartsWith(basePath, StringComparison.OrdinalIgnoreCase)
End Function

''' <summary>
''' Runs the whole conversion on the UI thread, posting progress to Form1.Label3 and calling
''' Application.DoEvents so the form repaints between steps. The arrays subj, chapt and imgle start
''' with two slots and grow by one per entry; chapt and imgle fill from index 1 and subj from index
''' 2, which is why the later loops start where they do.
''' </summary>
Public Sub DoVersion2()
    Dim i As Integer
    Dim errFlag As Boolean = False
    Dim wFlag As Boolean = False
    Dim pubId As String
    Dim subj(1) As String
    Dim chapt(1) As String
    Dim imgle(1) As String
    Dim wTitle As String = ""
    Dim wCreate As String = ""
    Dim pubOPS As String = ""
    Dim wCover As String = ""
    Dim wPublisher As String = ""
    Dim wDate As String = ""
    Dim wDescription As String = ""
    Dim wSource As String = ""

    Form1.Label3.Text = "起動パスを取得しています。"
    Application.DoEvents()
    Dim sDirPath As String = GetMyPath()
    Dim tagCP, tagBL As Boolean

    ' The work folder name is appended directly, so sDirPath is expected to end with a separator.
    ' The tree created here, META-INF plus PRILEFEN with css and images, is exactly what is added
    ' to the archive at the end.
    Dim tmpFolder As String = sDirPath & "michyotmp\"
    Dim micFolder As String = tmpFolder & "META-INF\"
    Dim documFolder As String = tmpFolder & "PRILEFEN\"
    Dim cssFolder As String = documFolder & "css\"
    Dim imagFolder As String = documFolder & "images\"

    Form1.Label3.Text = "作業フォルダを作成しています。"
    Application.DoEvents()
    ' A folder left by an earlier run, including one kept when a run stopped on bad input, is
    ' removed so stale images cannot end up in the new book.
    If Directory.Exists(tmpFolder) Then
        DeleteDirectory(tmpFolder)
    End If

    Directory.CreateDirectory(tmpFolder)
    Directory.CreateDirectory(micFolder)
    Directory.CreateDirectory(documFolder)
    Directory.CreateDirectory(cssFolder)
    Directory.CreateDirectory(imagFolder)

    Call getAllTags(Form1.TextBox1.Text)

    Form1.Label3.Text = "基本情報ファイルを作成しています。"
    Application.DoEvents()
    Dim wPath As String = tmpFolder & "mimetype"
    ' Shift_JIS writes no byte order mark, so mimetype holds only the ASCII media type, as the
    ' EPUB container format requires; the UTF-8 writers used for the other files do emit a mark.
    Dim st As StreamWriter = New StreamWriter(wPath, False, Encoding.GetEncoding("shift_jis"))
    st.Write("application/epub+zip")
    st.Close()
    st = Nothing

    Form1.Label3.Text = "コンテナファイルを作成しています。"
    Application.DoEvents()
    wPath = micFolder & "container.xml"
    st = New StreamWriter(wPath, False, Encoding.GetEncoding("utf-8"))
    st.WriteLine("<?xml version=""1.0"" encoding=""UTF-8"" ?>")
    st.WriteLine("<container version=""1.0"" xmlns=""urn:oasis:names:tc:opendocument:xmlns:container"">")
    st.WriteLine("   <rootfiles>")
    ' This path must match the package file written later as PRILEFEN\mcyof.opf, or readers cannot
    ' find the package.
    st.WriteLine("      <rootfile full-path=""PRILEFEN/mcyof.opf"" media-type=""application/oebps-package+xml"" />")
    st.WriteLine("   </rootfiles>")
    st.WriteLine("</container>")
    st.Close()
    st = Nothing

    Dim sPath As String = Form1.TextBox1.Text
    Dim dPath As String = documFolder & "main.xhtml"
    st = New StreamWriter(dPath, False, Encoding.GetEncoding("utf-8"))
    Dim rStr, hStr, sStr, tStr, [cStr] As String
    Dim flg As Boolean = True

    ' メインファイル作成
    Dim srd As StreamReader = New StreamReader(sPath, Encoding.GetEncoding("UTF-8"))
    ' Set after an image tag and cleared after the next text line; while set, a paragraph break
    ' does not close the open <p>, so text right after an image stays in the image's paragraph.
    Dim imgFlg As Boolean = False
    ' A copy that fails throws: the manuscript and main.xhtml are closed first.
    Try
    ' Reads until Peek reports end of stream; every line passes through the whole tag chain, and
    ' flg is cleared at the end of each pass.
    Do While srd.Peek() > -1
        Form1.Label3.Text = "メインファイルを作成しています。"
        Application.DoEvents()

        rStr = srd.ReadLine()
        wFlag = False
        ' Every tag is exactly eleven characters, so the first eleven characters decide a line's
        ' kind; a plain text line matches none of the tags below.
        hStr = sLeft(rStr, 11)
        ' flg is true only on the first line, which must begin with ###ARIEL###; anything else
        ' marks the input invalid and ends the loop with errFlag set.
        If hStr <> "###ARIEL###" And flg Then
            Form1.Label3.Text = "入力ファイルが正しくありません。"
            errFlag = True
            Exit Do
        End If
        ' Each tag branch empties rStr, so after the tag chain the line is treated as blank and
        ' sets tagBL instead of being written as text.
        If hStr = "###ARIEL###" Then
            st.WriteLine("<?xml version=""1.0"" encoding=""utf-8""?>")
            st.WriteLine("<!DOCTYPE html>")
            st.WriteLine("<html xmlns=""http://www.w3.org/1999/xhtml""")
            st.WriteLine(" xmlns:epub=""http://www.idpf.org/2007/ops""")
            st.WriteLine(" xml:lang=""ja"">")
            st.WriteLine("<head>")
            st.WriteLine("<link rel=""stylesheet"" type=""text/css"" href=""css/prilefen.css"" />")
            st.WriteLine("</head>")
            st.WriteLine("<body>")
            wFlag = True
            rStr = ""
        End If
        ' Title, author, publisher, description, subjects and source are escaped for the XML files.
        If hStr = "###TITLE###" Then
            tStr = rStr.Replace("###TITLE###", "")
            wTitle = System.Security.SecurityElement.Escape(tStr)
            wFlag = True
            rStr = ""
        End If
        If hStr = "###CREAT###" Then
            tStr = rStr.Replace("###CREAT###", "")
            wCreate = System.Security.SecurityElement.Escape(tStr)
            wFlag = True
            rStr = ""
        End If
        If hStr = "###PUBLI###" Then
            tStr = rStr.Replace("###PUBLI###", "")
            wPublisher = System.Security.SecurityElement.Escape(tStr)
            wFlag = True
            rStr = ""
        End If
        If hStr = "###DESCR###" Then
            tStr = rStr.Replace("###DESCR###", "")
            wDescription = System.Security.SecurityElement.Escape(tStr)
            wFlag = True
            rStr = ""
        End If
        ' Dates are kept as written, without escaping; ###ORIDA### text later goes into dc:date
        ' and the title page.
        If hStr = "###ORIDA###" Then
            tStr = rStr.Replace("###ORIDA###", "")
            wDate = tStr
            wFlag = True
            rStr = ""
        End If
        If hStr = "###OPSDA###" Then
            tStr = rStr.Replace("###OPSDA###", "")
            pubOPS = tStr
            wFlag = True
            rStr = ""
        End If
        If hStr = "###SUBJE###" Then
            tStr = rStr.Replace("###SUBJE###", "")
            ' The array grows first and the value goes into the new last slot, so the first
            ' subject lands at index 2 and slots 0 and 1 stay unset.
            ReDim Preserve subj(UBound(subj) + 1)
            subj(UBound(subj)) = System.Security.SecurityElement.Escape(tStr)
            wFlag = True
            rStr = ""
        End If
        If hStr = "###COVER###" Then
            Form1.Label3.Text = "表紙画像をコピーしています。"
            Application.DoEvents()
            tStr = rStr.Replace("###COVER###", "")
            wCover = tStr
            ' The cover name is resolved against the manuscript's folder and copied into images;
            ' wCover keeps the bare name for the cover page, the cover meta and the manifest.
            sStr = System.IO.Path.GetDirectoryName(sPath)
            If sRight(sStr, 1) <> "\" Then
                sStr = sStr & "\"
            End If
            sStr = sStr & tStr
            [cStr] = imagFolder & tStr
            ' Both the destination under images and the source beside the manuscript must stay
            ' inside their folders; a name such as ..\x.jpg fails a test, so the run stops with
            ' errFlag set before anything is copied.
            If Not IsInFolder(imagFolder, [cStr]) OrElse Not IsInFolder(System.IO.Path.GetDirectoryName(sPath), sStr) Then
                Form1.Label3.Text = "入力ファイルが正しくありません。"
                errFlag = True
                Exit Do
            End If
            ' An image copied earlier under the same name is overwritten.
            File.Copy(sStr, [cStr], True)
            Application.DoEvents()
            wFlag = True
            rStr = ""
        End If
        If hStr = "###CONTA###" Then
            tStr = rStr.Replace("###CONTA###", "")
            wSource = System.Security.SecurityElement.Escape(tStr)
            wFlag = True
            rStr = ""
        End If
        If hStr = "###CHAPT###" Then
            ' A heading cannot sit inside a paragraph, so an open <p> is closed first.
            If tagCP Then
                st.WriteLine("</p>")
                tagCP = False
            End If
            ' The anchor number is the current upper bound, and the array grows after the title is
            ' stored: two chapters go to chapt(1) and chapt(2) with anchors chapt1 and chapt2,
            ' leaving UBound at 3, so the nav and NCX loops run 1 To UBound - 1.
            i = UBound(chapt)
            tStr = "<span id=""chapt" & i.ToString & """></span>"
            st.WriteLine(tStr)
            tStr = rStr.Replace("###CHAPT###", "")
            chapt(i) = tStr
            ReDim Preserve chapt(UBound(chapt) + 1)
            ' Because rStr is emptied afterwards, the heading counts as a blank line and the next
            ' text line opens a fresh paragraph.
            rStr = "<h3>" & tStr & "</h3>"
            st.WriteLine(rStr)
            rStr = ""
        End If
        If hStr = "###IMGLE###" Then
            tStr = rStr.Replace("###IMGLE###", "")
            Form1.Label3.Text = tStr & "をコピーしています。"
            Application.DoEvents()
            sStr = System.IO.Path.GetDirectoryName(sPath)
            If sRight(sStr, 1) <> "\" Then
                sStr = sStr & "\"
            End If
            sStr = sStr & tStr
            [cStr] = imagFolder & tStr
            If Not IsInFolder(imagFolder, [cStr]) OrElse Not IsInFolder(System.IO.Path.GetDirectoryName(sPath), sStr) Then
                Form1.Label3.Text = "入力ファイルが正しくありません。"
                errFlag = True
                Exit Do
            End If
            ' The name is recorded for the manifest before the copy; imgle fills from index 1 like
            ' chapt, and a name used twice is listed twice.
            i = UBound(imgle)
            imgle(i) = tStr
            ReDim Preserve imgle(UBound(imgle) + 1)
            File.Copy(sStr, [cStr], True)
            Application.DoEvents()
            tStr = "<img src=""images/" & tStr & """ class=""left"" />"
            st.WriteLine(tStr)
            rStr = ""
            imgFlg = True
        End If
        ' Same steps as ###IMGLE###, with the image floated right through class right.
        If hStr = "###IMGRI###" Then
            tStr = rStr.Replace("###IMGRI###", "")
            Form1.Label3.Text = tStr & "をコピーしています。"
            Application.DoEvents()
            sStr = System.IO.Path.GetDirectoryName(sPath)
            If sRight(sStr, 1) <> "\" Then
                sStr = sStr & "\"
            End If
            sStr = sStr & tStr
            [cStr] = imagFolder & tStr
            If Not IsInFolder(imagFolder, [cStr]) OrElse Not IsInFolder(System.IO.Path.GetDirectoryName(sPath), sStr) Then
                Form1.Label3.Text = "入力ファイルが正しくありません。"
                errFlag = True
                Exit Do
            End If
            i = UBound(imgle)
            imgle(i) = tStr
            ReDim Preserve imgle(UBound(imgle) + 1)
            File.Copy(sStr, [cStr], True)
            Application.DoEvents()
            tStr = "<img src=""images/" & tStr & """ class=""right"" />"
            st.WriteLine(tStr)
            rStr = ""
            imgFlg = True
        End If
        ' Same steps as ###IMGLE###, but the image follows a line break and class full sizes it to
        ' the full line height.
        If hStr = "###IMGWF###" Then
            tStr = rStr.Replace("###IMGWF###", "")
            Form1.Label3.Text = tStr & "をコピーしています。"
            Application.DoEvents()
            sStr = System.IO.Path.GetDirectoryName(sPath)
            If sRight(sStr, 1) <> "\" Then
                sStr = sStr & "\"
            End If
            sStr = sStr & tStr
            [cStr] = imagFolder & tStr
            If Not IsInFolder(imagFolder, [cStr]) OrElse Not IsInFolder(System.IO.Path.GetDirectoryName(sPath), sStr) Then
                Form1.Label3.Text = "入力ファイルが正しくありません。"
                errFlag = True
                Exit Do
            End If
            i = UBound(imgle)
            imgle(i) = tStr
            ReDim Preserve imgle(UBound(imgle) + 1)
            File.Copy(sStr, [cStr], True)
            Application.DoEvents()
            tStr = "<br /><img src=""images/" & tStr & """ class=""full"" />"
            st.WriteLine(tStr)
            rStr = ""
            imgFlg = True
        End If
        ' Same steps as ###IMGLE###, with the image wrapped in a div of class himg, which the
        ' stylesheet starts on a new page at full width.
        If hStr = "###IMGHF###" Then
            tStr = rStr.Replace("###IMGHF###", "")
            Form1.Label3.Text = tStr & "をコピーしています。"
            Application.DoEvents()
            sStr = System.IO.Path.GetDirectoryName(sPath)
            If sRight(sStr, 1) <> "\" Then
                sStr = sStr & "\"
            End If
            sStr = sStr & tStr
            [cStr] = imagFolder & tStr
            If Not IsInFolder(imagFolder, [cStr]) OrElse Not IsInFolder(System.IO.Path.GetDirectoryName(sPath), sStr) Then
                Form1.Label3.Text = "入力ファイルが正しくありません。"
                errFlag = True
                Exit Do
            End If
            i = UBound(imgle)
            imgle(i) = tStr
            ReDim Preserve imgle(UBound(imgle) + 1)
            File.Copy(sStr, [cStr], True)
            Application.DoEvents()
            tStr = "<center><div class=""himg""><img src=""images/" & tStr & """ class=""himg"" /></div></center>"
            st.WriteLine(tStr)
            rStr = ""
            imgFlg = True
        End If
        ' These three tags are consumed here and write nothing to main.xhtml.
        If hStr = "###MWORD###" Then
            wFlag = True
            rStr = ""
        End If
        If hStr = "###TWORD###" Then
            wFlag = True
            rStr = ""
        End If
        If hStr = "###PWORD###" Then
            wFlag = True
            rStr = ""
        End If
        ' tagBL records that the previous line was blank or a tag line. Text after such a line
        ' starts a paragraph, closing the open one unless an image was just written. Text straight
        ' after text stays in the same paragraph and gets a <br /> first when it opens with a
        ' full-width space or an opening bracket.
        If rStr = "" Then
            tagBL = True
        Else
            If tagBL Then
                If tagCP And imgFlg = False Then
                    st.WriteLine("</p>")
                    tagCP = False
                End If
                If tagCP = False Then
                    st.WriteLine("<p>")
                    tagCP = True
                End If
            Else
                hStr = sLeft(rStr, 1)
                If hStr = "　" Or hStr = "「" Then
                    st.Write("<br />")
                End If
            End If
            ' Ruby and emphasis markup are converted only on text lines, after the paragraph tags
            ' have been written.
            rStr = DoRuby(rStr)
            rStr = DoStrong(rStr)
            st.WriteLine(rStr)
            imgFlg = False
            If wFlag = False Then
                tagBL = False
            End If
        End If
        flg = False
    Loop
    Catch
        srd.Close()
        st.Close()
        Throw
    End Try
    ' The last paragraph is closed, then a run of full-width spaces and breaks is added as
    ' trailing space after the text.
    If tagCP Then
        st.WriteLine("</p>")
        tagCP = False
    End If
    st.WriteLine("<p>　<br />　<br />　<br />　<br />　<br />　<br />　<br />　<br />　<br />　<br /></p>")
    st.WriteLine("</body>")
    st.WriteLine("</html>")
    srd.Close()
    srd = Nothing
    st.Close()
    st = Nothing
    ' On invalid input main.xhtml has been written and closed, but no other book file or archive
    ' is made, and the work folder stays until the next run clears it.
    If errFlag Then
        Return
    End If

    ' タイトルファイル作成
    Form1.Label3.Text = "タイトルファイルを作成しています。"
    Application.DoEvents()
    dPath = documFolder & "title.xhtml"
    st = New StreamWriter(dPath, False, Encoding.GetEncoding("utf-8"))
    st.WriteLine("<?xml version=""1.0"" encoding=""utf-8""?>")
    st.WriteLine("<html xmlns=""http://www.w3.org/1999/xhtml""")
    st.WriteLine(" xmlns:epub=""http://www.idpf.org/2007/ops""")
    st.WriteLine(" xml:lang=""ja"">")
    st.WriteLine("  <head>")
    st.WriteLine("    <meta name=""generator"" content=""HTML Tidy for FreeBSD (vers 25 March 2009), see www.w3.org"" />")
    st.WriteLine("    <title>Title Page</title>")
    st.WriteLine("    <link rel=""stylesheet"" href=""css/prilefen.css"" type=""text/css"" />")
    st.WriteLine("  </head>")
    st.WriteLine("  <body>")
    st.WriteLine("    <div class=""body"">")
    st.WriteLine("      <h1>" & wTitle & "</h1>")
    st.WriteLine("      <h3>" & wCreate & "</h3>")
    st.WriteLine("    </div>")
    st.WriteLine("    <b>Published:</b> " & wDate & "<br />")
    st.WriteLine("    <b>Type(s):</b> ")
    ' Subjects from index 2 are joined with commas and the last is written alone: subjects A, B, C
    ' print "A, ", "B, " and then C. With no subjects the loop is skipped and the unset subj(1)
    ' writes an empty line.
    For i = 2 To UBound(subj) - 1
        st.WriteLine(subj(i) & ", ")
    Next
    st.WriteLine(subj(UBound(subj)))
    st.WriteLine("<br />")
    st.WriteLine("    <b>Source:</b> " & wSource)
    st.WriteLine("  </body>")
    st.WriteLine("</html>")
    st.Close()
    st = Nothing

    ' ナビファイル作成
    Form1.Label3.Text = "ナビファイルを作成しています。"
    Application.DoEvents()
    dPath = documFolder & "nav.xhtml"
    st = New StreamWriter(dPath, False, Encoding.GetEncoding("utf-8"))
    st.WriteLine("<?xml version=""1.0"" encoding=""utf-8""?>")
    st.WriteLine("<!DOCTYPE html>")
    st.WriteLine("<html xmlns=""http://www.w3.org/1999/xhtml""")
    st.WriteLine(" xmlns:epub=""http://www.idpf.org/2007/ops""")
    st.WriteLine(" xml:lang=""ja"">")
    st.WriteLine("  <head>")
    st.WriteLine("    <meta name=""generator"" content=""HTML Tidy for FreeBSD (vers 25 March 2009), see www.w3.org"" />")
    st.WriteLine("    <title>" & pubMword & "</title>")
    st.WriteLine("    <link rel=""stylesheet"" href=""css/prilefen.css"" type=""text/css"" />")
    st.WriteLine("  </head>")
    st.WriteLine("  <body>")
    st.WriteLine("    <nav epub:type=""toc"">")
    st.WriteLine("       <h1>" & pubMword & "</h1>")
    st.WriteLine("       <ol>")
    st.WriteLine("        <li><a href=""title.xhtml"">" & pubTword & "</a></li>")
    ' The title page link comes first, then one link per chapter anchor written into main.xhtml.
    For i = 1 To UBound(chapt) - 1
        st.WriteLine("<li><a href=""main.xhtml#chapt" & i.ToString & """>" & chapt(i) & "</a></li>")
    Next
    st.WriteLine("       </ol>")
    st.WriteLine("    </nav>")
    st.WriteLine("  </body>")
    st.WriteLine("</html>")
    st.Close()
    st = Nothing

    ' 目次ファイル作成
    Form1.Label3.Text = "目次ファイルを作成しています。"
    Application.DoEvents()
    dPath = documFolder & "toc.ncx"
    st = New StreamWriter(dPath, False, Encoding.GetEncoding("utf-8"))
    st.WriteLine("<?xml version=""1.0"" encoding=""utf-8"" standalone=""no""?>")
    st.WriteLine("<ncx xmlns=""http://www.daisy.org/z3986/2005/ncx/"" version=""2005-1"">")
    st.WriteLine("<head>")
    ' The identifier joins creator, publisher, title and the current local time with colons
    ' removed. It is computed here, so toc.ncx must be written before mcyof.opf, which repeats the
    ' same value as dc:identifier.
    pubId = wCreate & wPublisher & wTitle & CStr(Now()).Replace(":", "")
    st.WriteLine("<meta name=""dtb:uid"" content=""" & pubId & """ />")
    st.WriteLine("<meta name=""dtb:depth"" content=""2"" />")
    st.WriteLine("<meta name=""dtb:totalPageCount"" content=""0"" />")
    st.WriteLine("<meta name=""dtb:maxPageNumber"" content=""0"" />")
    st.WriteLine("</head>")
    st.WriteLine("<docTitle>")
    st.WriteLine("<text>" & wTitle & "</text>")
    st.WriteLine("</docTitle>")
    st.WriteLine("<navMap>")
    ' playOrder follows the chapter number, starting at 1, matching the anchor ids.
    For i = 1 To UBound(chapt) - 1
        st.WriteLine("<navPoint id=""chapt" & i.ToString & """ playOrder=""" & i.ToString & """>")
        st.WriteLine("<navLabel><text>" & chapt(i) & "</text></navLabel>")
        st.WriteLine("<content src=""main.xhtml#chapt" & i.ToString & """ />")
        st.WriteLine("</navPoint>")
    Next
    st.WriteLine("</navMap>")
    st.WriteLine("</ncx>")
    st.Close()
    st = Nothing

    ' カバーファイル作成
    Form1.Label3.Text = "カバーファイルを作成しています。"
    Application.DoEvents()
    ' titlepage.xhtml is the cover page, showing only the cover image at full height; title.xhtml
    ' holds the title, author and details.
    dPath = documFolder & "titlepage.xhtml"
    st = New StreamWriter(dPath, False, Encoding.GetEncoding("utf-8"))
    st.WriteLine("<?xml version=""1.0"" encoding=""utf-8"" standalone=""no""?>")
    st.WriteLine("<!DOCTYPE html>")
    st.WriteLine("<html xmlns=""http://www.w3.org/1999/xhtml"" xml:lang=""en"">")
    st.WriteLine("<head>")
    st.WriteLine("<title>" & wTitle & "</title>")
    st.WriteLine("<style type=""text/css"">")
    st.WriteLine("@page {padding: 0pt; margin:0pt}")
    st.WriteLine("body { text-align: center; padding:0pt; margin: 0pt; }")
    st.WriteLine("div { margin: 0pt; padding: 0pt; height:100%;}")
    st.WriteLine("img.sgc {height: 100%}")
    st.WriteLine("</style>")
    st.WriteLine("</head>")
    st.WriteLine("<body>")
    st.WriteLine("<div>")
    st.WriteLine("<img class=""sgc"" src=""images/" & wCover & """ />")
    st.WriteLine("</div>")
    st.WriteLine("</body>")
    st.WriteLine("</html>")
    st.Close()
    st = Nothing

    ' オプションファイル作成
    Form1.Label3.Text = "オプションファイルを作成しています。"
    Application.DoEvents()
    dPath = documFolder & "mcyof.opf"
    st = New StreamWriter(dPath, False, Encoding.GetEncoding("utf-8"))
    st.WriteLine("<?xml version=""1.0"" encoding=""UTF-8"" ?>")
    st.WriteLine("<package version=""3.0"" unique-identifier=""BookID"" xmlns=""http://www.idpf.org/2007/opf"">")
    st.WriteLine("  <metadata xmlns:dc=""http://purl.org/dc/elements/1.1/"" xmlns:opf=""http://www.idpf.org/2007/opf"">")
    st.WriteLine("    <dc:title>" & wTitle & "</dc:title>")
    st.WriteLine("    <dc:language>ja</dc:language>")
    st.WriteLine("    <dc:creator>" & wCreate & "</dc:creator>")
    st.WriteLine("    <dc:publisher>" & wPublisher & "</dc:publisher>")
    st.WriteLine("    <dc:description>" & wDescription & "</dc:description>")
    st.WriteLine("    <dc:identifier id=""BookID"">" & pubId & "</dc:identifier>")
    st.WriteLine("    <dc:date>" & wDate & "</dc:date>")
    ' The modified time is the ###OPSDA### text, written verbatim.
    st.WriteLine("    <meta property=""dcterms:modified"">" & pubOPS & "</meta>")
    ' Each collected subject, from index 2 up to the upper bound, becomes one dc:subject.
    For i = 2 To UBound(subj)
        st.WriteLine("<dc:subject>" & subj(i) & "</dc:subject>")
    Next
    st.WriteLine("    <meta content=""" & wCover & """ name=""cover"" />")
    st.WriteLine("  </metadata>")
    st.WriteLine("  <manifest>")
    st.WriteLine("    <item id=""nav""")
    st.WriteLine("      href=""nav.xhtml""")
    st.WriteLine("      properties=""nav""")
    st.WriteLine("      media-type=""application/xhtml+xml"" />")
    st.WriteLine("    <item id=""ncx""")
    st.WriteLine("      href=""toc.ncx""")
    st.WriteLine("      media-type=""application/x-dtbncx+xml"" />")
    st.WriteLine("    <item id=""coverpage""")
    st.WriteLine("      href=""titlepage.xhtml""")
    st.WriteLine("      media-type=""application/xhtml+xml"" />")
    st.WriteLine("    <item id=""titlepage""")
    st.WriteLine("      href=""title.xhtml""")
    st.WriteLine("      media-type=""application/xhtml+xml"" />")
    st.WriteLine("    <item id=""main""")
    st.WriteLine("      href=""main.xhtml""")
    st.WriteLine("      media-type=""application/xhtml+xml"" />")
    st.WriteLine("    <item id=""prilefen.css""")
    st.WriteLine("      href=""css/prilefen.css""")
    st.WriteLine("      media-type=""text/css"" />")

    ' The cover's manifest id is its bare file name, and it is the only item marked cover-image.
    st.WriteLine("    <item id=""" & wCover & """")
    st.WriteLine("      href=""images/" & wCover & """")
    st.WriteLine("      properties=""cover-image""")
    ' Only the uppercase extensions listed, with their leading dot, get a media type; any other
    ' value writes an empty media-type.
    tStr = GetFileExt(wCover)
    Select Case tStr
        Case ".JPG"
            [cStr] = "image/jpeg"
        Case ".JPEG"
            [cStr] = "image/jpeg"
        Case ".PNG"
            [cStr] = "image/png"
        Case ".GIF"
            [cStr] = "image/gif"
        Case ".SVG"
            [cStr] = "image/svg+xml"
        Case Else
            [cStr] = ""
    End Select
    st.WriteLine("      media-type=""" & [cStr] & """ />")

    ' One manifest item per inline image, in the order the tags appeared; the cover is listed
    ' separately above and is not in imgle.
    For i = 1 To UBound(imgle) - 1
        tStr = GetFileExt(imgle(i))
        Select Case tStr
            Case ".JPG"
                [cStr] = "image/jpeg"
            Case ".JPEG"
                [cStr] = "image/jpeg"
            Case ".PNG"
                [cStr] = "image/png"
            Case ".GIF"
                [cStr] = "image/gif"
            Case ".SVG"
                [cStr] = "image/svg+xml"
            Case Else
                [cStr] = ""
        End Select
        st.WriteLine("    <item id=""" & imgle(i) & """")
        st.WriteLine("      href=""images/" & imgle(i) & """")
        st.WriteLine("      media-type=""" & [cStr] & """ />")
    Next
    st.WriteLine("  </manifest>")
    ' Right-to-left page progression matches the vertical-rl writing mode in the stylesheet below;
    ' the reading order is cover, contents, title page, then text.
    st.WriteLine("  <spine toc=""ncx"" page-progression-direction=""rtl"">")
    st.WriteLine("    <itemref idref=""coverpage"" linear=""yes"" />")
    st.WriteLine("    <itemref idref=""nav"" linear=""yes"" />")
    st.WriteLine("    <itemref idref=""titlepage"" linear=""yes"" />")
    st.WriteLine("    <itemref idref=""main"" linear=""yes"" />")
    st.WriteLine("  </spine>")
    st.WriteLine("  <guide>")
    st.WriteLine("    <reference type=""title-page"" title=""Title Page"" href=""title.xhtml"" />")
    st.WriteLine("    <reference type=""text"" title=""Main"" href=""main.xhtml"" />")
    st.WriteLine("    <reference type=""cover"" title=""Cover"" href=""titlepage.xhtml"" />")
    st.WriteLine("    <reference type=""toc"" title=""Contents"" href=""nav.xhtml"" />")
    st.WriteLine("  </guide>")
    st.WriteLine("</package>")
    st.Close()
    st = Nothing

    ' 書式ファイル作成
    Form1.Label3.Text = "書式ファイルを作成しています。"
    Application.DoEvents()
    dPath = cssFolder & "prilefen.css"
    st = New StreamWriter(dPath, False, Encoding.GetEncoding("utf-8"))
    ' Each property is repeated with the -epub- and -webkit- prefixes so readers that support only
    ' a prefixed form still apply the vertical layout and emphasis marks.
    st.WriteLine("body {")
    st.WriteLine("  line-height: 170%;")
    st.WriteLine("  writing-mode: vertical-rl;")
    st.WriteLine("  -epub-writing-mode: vertical-rl;")
    st.WriteLine("  -webkit-writing-mode: vertical-rl;")
    st.WriteLine("  line-break: normal;")
    st.WriteLine("  -epub-line-break: normal;")
    st.WriteLine("  -webkit-line-break: normal;")
    st.WriteLine("}")
    st.WriteLine("strong.sesame {")
    st.WriteLine("  text-emphasis-style: sesame;")
    st.WriteLine("  -epub-text-emphasis-style: sesame;")
    st.WriteLine("  -webkit-text-emphasis-style: sesame;")
    st.WriteLine("}")
    st.WriteLine("strong.filled {")
    st.WriteLine("  text-emphasis-style: filled;")
    st.WriteLine("  -epub-text-emphasis-style: filled;")
    st.WriteLine("  -webkit-text-emphasis-style: filled;")
    st.WriteLine("}")
    st.WriteLine("img.left {")
    st.WriteLine("  float: left;")
    st.WriteLine("  margin: 0 15px 0 0;")
    st.WriteLine("  padding: 0;")
    st.WriteLine("  border: 0;")
    st.WriteLine("  height: 50%;")
    st.WriteLine("}")
    st.WriteLine("img.right {")
    st.WriteLine("  float: right;")
    st.WriteLine("  margin: 0 0 0 15px;")
    st.WriteLine("  padding: 0;")
    st.WriteLine("  border: 0;")
    st.WriteLine("  height: 50%;")
    st.WriteLine("}")
    st.WriteLine("img.full {")
    st.WriteLine("  clear: both;")
    st.WriteLine("  margin: 0 0 0 0;")
    st.WriteLine("  padding: 0;")
    st.WriteLine("  border: 0;")
    st.WriteLine("  height: 100%;")
    st.WriteLine("}")
    st.WriteLine("img.himg {")
    st.WriteLine("  width: 100%;")
    st.WriteLine("}")
    st.WriteLine("div.himg {")
    st.WriteLine("  margin: 0pt;")
    st.WriteLine("  padding: 0pt;")
    st.WriteLine("  width:100%;")
    st.WriteLine("  page-break-before: always;")
    st.WriteLine("}")
    st.Close()
    st = Nothing

    Form1.Label3.Text = "EPUBファイルを作成しています。"
    Application.DoEvents()
    Using zip As New ZipFile()
        Dim sourcePath, savePath As String
        Dim writeDirectory As String
        savePath = Form1.TextBox2.Text

        ' Entry names that plain ASCII cannot hold are stored in Shift_JIS; ASCII names are left
        ' as they are.
        zip.AlternateEncoding = Encoding.GetEncoding("shift_jis")
        zip.AlternateEncodingUsage = ZipOption.AsNecessary

        ' The EPUB container format requires mimetype to be the first entry, stored uncompressed,
        ' so it is added alone at the archive root before the level is raised. Each entry keeps
        ' the level in force when it is added. Windows-format time fields are turned off so they
        ' are not written into the entries.
        zip.CompressionLevel = Ionic.Zlib.CompressionLevel.None
        zip.EmitTimesInWindowsFormatWhenSaving = False
        sourcePath = tmpFolder & "mimetype"
        zip.AddFile(sourcePath, "")

        zip.CompressionLevel = Ionic.Zlib.CompressionLevel.BestCompression

        sourcePath = tmpFolder & "PRILEFEN"
        writeDirectory = "PRILEFEN"
        zip.AddDirectory(sourcePath, writeDirectory)
        sourcePath = tmpFolder & "META-INF"
        writeDirectory = "META-INF"
        zip.AddDirectory(sourcePath, writeDirectory)

        ' The archive goes to the path from Form1.TextBox2, after which the work folder is
        ' deleted.
        zip.Save(savePath)
    End Using

    If Directory.Exists(tmpFolder) Then
        DeleteDirectory(tmpFolder)
    End If

    Form1.Label3.Text = "作成が完了しました。"
    Application.DoEvents()
End Sub
End Module
