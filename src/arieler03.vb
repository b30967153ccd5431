''' <summary>
''' Builds a fixed-layout EPUB 3 book from a tagged text file, whose path is in Form1.TextBox1, and
''' the image files in the same folder, and saves the archive to the path in Form1.TextBox2.
''' DoVersion3 runs as one linear pass: it rebuilds a scratch folder under the path from GetMyPath
''' and reads the header tags into local strings. It then turns each other file in the text file's
''' folder into a one-image XHTML page, and writes the cover page, navigation list and package
''' document from what it gathered. The page list kept in aFile ties the page loop to the nav,
''' manifest and spine loops, so all four must agree on its layout. Last, the scratch folder is
''' zipped with mimetype first and uncompressed, then deleted.
''' </summary>
Module arieler03

    ''' <summary>
    ''' Progress goes to Form1.Label3, and each update is followed by DoEvents so the label repaints
    ''' while this long work holds the UI thread. An exception from file access or GetImageSize is
    ''' not caught here for good: it propagates to the caller.
    ''' </summary>
    Public Sub DoVersion3()

        '****************************************************************************
        'ver3作成
        '****************************************************************************
        Dim myPath As String
        Dim sFile As String
        Dim sWork As String
        ' aSubject and aFile start with two slots, and slot 0 is never filled. Each new item goes
        ' into the last slot, which is then grown by one. So items sit at 1 to UBound-1 and the
        ' last slot stays empty; for example, two subjects land in slots 1 and 2, leaving UBound
        ' 3.
        Dim aSubject(1) As String
        Dim aImage(1) As String
        Dim aFile(1) As String
        Dim sTitle As String = ""
        Dim sAuthor As String = ""
        Dim sPublisher As String = ""
        Dim sCover As String = ""
        Dim sSource As String = ""
        Dim sDescription As String = ""
        Dim sDate As String = ""
        Dim sOpsDate As String = ""
        Dim blError As Boolean = False


        Form1.Label3.Text = "起動パスを取得しています。"
        System.Windows.Forms.Application.DoEvents()

        ''****************************************************************************
        '起動パスの取得
        ''****************************************************************************
        Dim imgW As Integer
        Dim imgH As Integer
        Dim dFile As String
        myPath = GetMyPath()
        ' The whole book is assembled under this folder and later zipped. The PRILEFEN name must
        ' stay in step with the rootfile path in container.xml and with the folder names given to
        ' AddDirectory.
        Dim mPath As String = myPath & "michyotmp\"        '作業エリア
        Dim mPathIn As String = mPath & "META-INF\"
        Dim mPathMI As String = mPath & "PRILEFEN\"
        Dim mPathCs As String = mPathMI & "css\"
        Dim mPathIm As String = mPathMI & "images\"   'ここに画像ファイルを展開

        Form1.Label3.Text = "作業フォルダを作成しています。"
        System.Windows.Forms.Application.DoEvents()

        ''****************************************************************************
        '作業用フォルダをクリア
        ''****************************************************************************
        If System.IO.Directory.Exists(mPath) Then
            DeleteDirectory(mPath)
        End If
        System.IO.Directory.CreateDirectory(mPath)
        System.IO.Directory.CreateDirectory(mPathIn)
        System.IO.Directory.CreateDirectory(mPathMI)
        System.IO.Directory.CreateDirectory(mPathIm)

        'タグパラメータの取得
        getAllTags(Form1.TextBox1.Text)

        Form1.Label3.Text = "基本情報ファイルを作成しています。"
        System.Windows.Forms.Application.DoEvents()
        ''****************************************************************************
        '基本情報ファイルのコピー　⇒mimetypeを作成
        ''****************************************************************************
        'mimetype
        sFile = mPath & "mimetype"
        ' shift_jis writes these ASCII characters as single bytes with no byte-order mark, so the
        ' file holds exactly the media type text.
        Dim swOut = New System.IO.StreamWriter(sFile, False, System.Text.Encoding.GetEncoding("shift_jis"))

        swOut.Write("application/epub+zip")

        swOut.Close()
        swOut = Nothing

        ''****************************************************************************
        'コンテナファイルのコピー　⇒META-INF/container.xmlを作成
        ''****************************************************************************
        Form1.Label3.Text = "コンテナファイルを作成しています。"
        System.Windows.Forms.Application.DoEvents()
        sFile = mPathIn & "container.xml"
        ' The rootfile path written here must match the package document that is created later as
        ' PRILEFEN\mcyof.opf.
        swOut = New System.IO.StreamWriter(sFile, False, System.Text.Encoding.GetEncoding("utf-8"))
        swOut.WriteLine("<?xml version=""1.0"" encoding=""UTF-8"" ?>")
        swOut.WriteLine("<container version=""1.0"" xmlns=""urn:oasis:names:tc:opendocument:xmlns:container"">")
        swOut.WriteLine("   <rootfiles>")
        swOut.WriteLine("      <rootfile full-path=""PRILEFEN/mcyof.opf"" media-type=""application/oebps-package+xml"" />")
        swOut.WriteLine("   </rootfiles>")
        swOut.WriteLine("</container>")
        swOut.Close()
        swOut = Nothing

        ''****************************************************************************
        '書籍データの展開　⇒PRILEFEN/mcyof.opf/*.xhtmlを作成　⇒（メタデータはmcyof.opfとしてMICHYOフォルダへ入れる）
        ''****************************************************************************
        Dim myData As String = Form1.TextBox1.Text
        Dim srIn As System.IO.StreamReader
        Dim flgFirst As Boolean = True

        'テキストファイルをすべて読み込む
        srIn = New System.IO.StreamReader(myData, System.Text.Encoding.GetEncoding("UTF-8"))
        Dim sObj As String           'STR OBJ
        Dim sStr As String           'STR DAT
        Dim sVal As String           'VAL
        Dim flgPar As Boolean
        Dim flgParStr As Boolean

        flgPar = False

        'ヘッダー部分
        While srIn.Peek() > -1
            Form1.Label3.Text = "書籍情報を解析しています。"
            System.Windows.Forms.Application.DoEvents()
            'テキストデーター読み込み
            sStr = srIn.ReadLine()
            flgParStr = False

            ' Every tag is exactly 11 characters, so comparing the first 11 characters of a line
            ' identifies it.
            sObj = sLeft(sStr, 11)
            ' Only the first line is checked: it must start with the 11-character ###ARIEL### tag,
            ' and after that flgFirst is False. An empty file leaves the loop without any error.
            If sObj <> "###ARIEL###" And flgFirst = True Then
                Form1.Label3.Text = "入力ファイルが正しくありません。"
                blError = True
                Exit While
            Else
                If sObj = "###ARIEL###" Then flgFirst = False
            End If

            If sObj = "###TITLE###" Then
                ' Replace removes the tag wherever it appears in the line and keeps the rest as
                ' the value. A repeated tag overwrites the earlier value.
                sVal = sStr.Replace("###TITLE###", "")
                ' Title, author, publisher, description and subjects are escaped for the XML files.
                sTitle = System.Security.SecurityElement.Escape(sVal)
            End If
            If sObj = "###CREAT###" Then
                sVal = sStr.Replace("###CREAT###", "")
                sAuthor = System.Security.SecurityElement.Escape(sVal)
            End If
            If sObj = "###PUBLI###" Then
                sVal = sStr.Replace("###PUBLI###", "")
                sPublisher = System.Security.SecurityElement.Escape(sVal)
            End If
            If sObj = "###DESCR###" Then
                sVal = sStr.Replace("###DESCR###", "")
                sDescription = System.Security.SecurityElement.Escape(sVal)
            End If
            If sObj = "###ORIDA###" Then
                sVal = sStr.Replace("###ORIDA###", "")
                ' Dates are kept unescaped and go as they stand into dc:date and dcterms:modified.
                sDate = sVal
            End If
            If sObj = "###OPSDA###" Then
                sVal = sStr.Replace("###OPSDA###", "")
                sOpsDate = sVal
            End If
            If sObj = "###SUBJE###" Then
                sVal = sStr.Replace("###SUBJE###", "")
                ' Each SUBJE line adds one subject, so several lines give several dc:subject
                ' elements.
                aSubject(UBound(aSubject)) = System.Security.SecurityElement.Escape(sVal)
                ReDim Preserve aSubject(UBound(aSubject) + 1)
            End If
            If sObj = "###COVER###" Then
                sVal = sStr.Replace("###COVER###", "")
                ' The cover name is used raw as a file name in the text file's folder. It keeps
                ' that file out of the page list and locates the cover image later.
                sCover = sVal   '実際のカバー
            End If
            If sObj = "###CONTA###" Then
                sVal = sStr.Replace("###CONTA###", "")
                sSource = sVal
            End If
            If sObj = "###MWORD###" Then
                flgParStr = True
                sStr = ""
            End If
            If sObj = "###TWORD###" Then
                flgParStr = True
                sStr = ""
            End If
            If sObj = "###PWORD###" Then
                flgParStr = True
                sStr = ""
            End If
        End While
        srIn.Close()
        srIn = Nothing

        ' A missing ###ARIEL### first line stops the build here, after only the mimetype and
        ' container files have been written.
        If blError = True Then
            Exit Sub
        End If


        ''****************************************************************************
        '図版ファイルをコピーする　⇒PRILEFEN/images/*.jpg/gif/png　⇒必要ないかも
        ''****************************************************************************
        Form1.Label3.Text = "ファイルの一覧を作成しています。"
        System.Windows.Forms.Application.DoEvents()

        Dim mydir As String = System.IO.Path.GetDirectoryName(myData)
        Dim files() As String = System.IO.Directory.GetFiles(mydir)
        ' Sorting the full paths makes page numbers follow the order of file names in the folder.
        Array.Sort(files)
        Dim fil As String
        Dim fl_t1 As String
        Dim fl_t2 As String
        Dim fl_v1 As String
        Dim fl_v2 As String
        For cnt3 As Integer = 0 To files.Count - 1
            fil = System.IO.Path.GetFileName(myData)
            fl_t1 = UCase(fil)
            fl_t2 = UCase(sCover)
            sWork = files(cnt3)
            fl_v1 = System.IO.Path.GetFileName(sWork)
            fl_v2 = UCase(fl_v1)
            ' Both names are upper-cased, so the text file and the cover are skipped regardless of
            ' letter case. Every other file, of whatever type, is treated as a page image.
            If fl_v2 <> fl_t1 And fl_v2 <> fl_t2 Then
                ' gno is taken from UBound(aFile) before the new name is stored, so it is 1 for
                ' the first page, 2 for the second, and so on.
                Dim gno As Integer = UBound(aFile)
                Form1.Label3.Text = "ページ" & gno.ToString & "を作成しています。"
                System.Windows.Forms.Application.DoEvents()
                ' The number is padded to four digits, so gno 1 gives "00001", then "0001", and
                ' the page is named page0001.xhtml.
                fl_v1 = "0000" & gno.ToString
                fl_v1 = sRight(fl_v1, 4)
                sFile = mPathMI & "page" & fl_v1 & ".xhtml"
                swOut = New System.IO.StreamWriter(sFile, False, System.Text.Encoding.GetEncoding("utf-8"))
                swOut.WriteLine("<?xml version=""1.0"" encoding=""utf-8"" standalone=""no""?>")
                swOut.WriteLine("<!DOCTYPE html>")
                swOut.WriteLine("<html xmlns=""http://www.w3.org/1999/xhtml"" xml:lang=""en"">")
                swOut.WriteLine("<head>")
                ' The page title uses the unpadded number, for example 12, while the nav labels
                ' use the padded 0012.
                swOut.WriteLine("<title>" & sTitle & " " & pubPword & gno.ToString & "</title>")
                swOut.WriteLine("<style type=""text/css"">")
                swOut.WriteLine("@page {padding: 0pt; margin:0pt}")
                swOut.WriteLine("body { text-align: center; padding:0pt; margin: 0pt; }")
                swOut.WriteLine("div { margin: 0pt; padding: 0pt; width:100%; height:100%;}")
                swOut.WriteLine("img.sgc {height: 100%}")
                swOut.WriteLine("</style>")
                ' A file that cannot be read or copied throws: the page is closed first.
                Try
                    GetImageSize(imgW, imgH, sWork)
                    ' The viewport is set to the image's own width and height, so each
                    ' fixed-layout page matches its picture.
                    swOut.WriteLine("<meta name=""viewport"" content=""width=" & imgW.ToString & ", height=" & imgH.ToString & """ />")
                    swOut.WriteLine("</head>")
                    swOut.WriteLine("<body>")
                    swOut.WriteLine("<div>")
                    ' The img src and the copy target at dFile are both built from fl_v1 plus the
                    ' source file's extension; they must change together or the page loses its
                    ' image.
                    swOut.WriteLine("<img src=""images/page" & fl_v1 & System.IO.Path.GetExtension(sWork) & """ />")
                    swOut.WriteLine("</div>")
                    swOut.WriteLine("</body>")
                    swOut.WriteLine("</html>")

                    Form1.Label3.Text = System.IO.Path.GetFileName(sWork) & "をコピーしています。"
                    System.Windows.Forms.Application.DoEvents()

                    dFile = mPathIm & "page" & fl_v1 & System.IO.Path.GetExtension(sWork)
                    System.IO.File.Copy(sWork, dFile, True)
                Catch
                    swOut.Close()
                    Throw
                End Try
                ' This records the copied name, such as page0001.png, for the image items in the
                ' manifest. It runs only after the copy has succeeded.
                aFile(UBound(aFile)) = System.IO.Path.GetFileName(dFile)
                ReDim Preserve aFile(UBound(aFile) + 1)

                System.Windows.Forms.Application.DoEvents()

                ' The page stream is closed only after its image is copied, so a completed page
                ' always has its image in images.
                swOut.Close()
                swOut = Nothing
            End If
        Next


        Form1.Label3.Text = "カバーファイルを作成しています。"
        System.Windows.Forms.Application.DoEvents()
        sFile = mPathMI & "titlepage.xhtml"
        swOut = New System.IO.StreamWriter(sFile, False, System.Text.Encoding.GetEncoding("utf-8"))
        swOut.WriteLine("<?xml version=""1.0"" encoding=""utf-8"" standalone=""no""?>")
        swOut.WriteLine("<!DOCTYPE html>")
        swOut.WriteLine("<html xmlns=""http://www.w3.org/1999/xhtml"" xml:lang=""en"">")
        swOut.WriteLine("<head>")
        swOut.WriteLine("<title>" & sTitle & "</title>")
        swOut.WriteLine("<style type=""text/css"">")
        swOut.WriteLine("@page {padding: 0pt; margin:0pt}")
        swOut.WriteLine("body { text-align: center; padding:0pt; margin: 0pt; }")
        swOut.WriteLine("div { margin: 0pt; padding: 0pt; width:100%; height:100%;}")
        swOut.WriteLine("img.sgc {height: 100%}")
        swOut.WriteLine("</style>")

        Dim dPath As String = System.IO.Path.GetDirectoryName(myData)
        ' A trailing backslash is added unless the folder path already ends with one, as a drive
        ' root does.
        If sRight(dPath, 1) <> "\" Then
            dPath &= "\"
        End If
        ' The cover is read from the same folder as the text file, under the name given by the
        ' COVER tag.
        sWork = dPath & sCover

        ' A cover that cannot be read throws: the cover page is closed first.
        Try
            GetImageSize(imgW, imgH, sWork)
        Catch
            swOut.Close()
            Throw
        End Try
        swOut.WriteLine("<meta name=""viewport"" content=""width=" & imgW.ToString & ", height=" & imgH.ToString & """ />")
        swOut.WriteLine("</head>")
        swOut.WriteLine("<body>")
        swOut.WriteLine("<div>")
        swOut.WriteLine("<img src=""images/cover" & System.IO.Path.GetExtension(sWork) & """ />")
        swOut.WriteLine("</div>")
        swOut.WriteLine("</body>")
        swOut.WriteLine("</html>")
        swOut.Close()
        swOut = Nothing

        Form1.Label3.Text = "カバーファイルをコピーしています。"
        System.Windows.Forms.Application.DoEvents()
        ' The cover is copied to images as "cover" plus its original extension, which is the name
        ' the title page's img src expects.
        dFile = mPathIm & "cover" & System.IO.Path.GetExtension(sWork)
        System.IO.File.Copy(sWork, dFile, True)

        ' From here sCover holds the name inside images. The cover meta, the cover item id and its
        ' href all use this name.
        sCover = "cover" & System.IO.Path.GetExtension(sWork)


        ''****************************************************************************
        'ナビゲーション情報としてページリストを作成する　⇒PRILEFEN/nav.xhtmlを作成
        ''****************************************************************************
        Form1.Label3.Text = "ナビファイルを作成しています。"
        System.Windows.Forms.Application.DoEvents()
        sFile = mPathMI & "nav.xhtml"
        swOut = New System.IO.StreamWriter(sFile, False, System.Text.Encoding.GetEncoding("utf-8"))
        swOut.WriteLine("<?xml version=""1.0"" encoding=""utf-8""?>")
        swOut.WriteLine("<!DOCTYPE html>")
        swOut.WriteLine("<html xmlns=""http://www.w3.org/1999/xhtml""")
        swOut.WriteLine(" xmlns:epub=""http://www.idpf.org/2007/ops""")
        swOut.WriteLine(" xml:lang=""ja"">")
        swOut.WriteLine("  <head>")
        swOut.WriteLine("    <title>" & pubMword & "</title>")
        swOut.WriteLine("  </head>")
        swOut.WriteLine("  <body>")
        swOut.WriteLine("    <nav epub:type=""toc"">")
        swOut.WriteLine("       <h1>" & pubMword & "</h1>")
        swOut.WriteLine("       <ol>")
        ' The title page is always the first entry, ahead of the numbered pages.
        swOut.WriteLine("        <li><a href=""titlepage.xhtml"">" & tagdata.pubTword & "</a></li>")
        ' With n pages, UBound(aFile) is n+1, so 0 To UBound-2 gives gno 1 to n, matching the page
        ' files written above. The manifest and spine loops use the same bounds.
        For ix As Integer = 0 To UBound(aFile) - 2
            Dim gno As Integer = ix + 1
            fl_v1 = "0000" & gno.ToString
            fl_v1 = sRight(fl_v1, 4)
            fl_v2 = fl_v1 & ".xhtml"

            ' Entry labels join pubPword with the four-digit number, for example pubPword & "0003"
            ' for page0003.xhtml.
            swOut.WriteLine("<li><a href=""page" & fl_v2 & """>" & pubPword & fl_v1 & "</a></li>")
        Next
        swOut.WriteLine("       </ol>")
        swOut.WriteLine("    </nav>")
        swOut.WriteLine("  </body>")
        swOut.WriteLine("</html>")
        swOut.Close()
        swOut = Nothing

        ''****************************************************************************
        'メタデータ（書籍の情報）を作成する　⇒PRILEFEN/mcyof.opfを作成　※opfは差し込み、（スパイン情報(HTML)）は自動メタデータに含まれる
        ''****************************************************************************
        'mcyof.opf
        'METAINFは作成済み

        Form1.Label3.Text = "オプションファイルを作成しています。"
        System.Windows.Forms.Application.DoEvents()
        sFile = mPathMI & "mcyof.opf"
        swOut = New System.IO.StreamWriter(sFile, False, System.Text.Encoding.GetEncoding("utf-8"))

        swOut.WriteLine("<?xml version=""1.0"" encoding=""UTF-8"" ?>")
        ' unique-identifier names BookID, which must equal the id on dc:identifier below.
        swOut.WriteLine("<package version=""3.0"" unique-identifier=""BookID"" xmlns=""http://www.idpf.org/2007/opf""")
        swOut.WriteLine("  prefix=""rendition: http://www.idpf.org/vocab/rendition/#"">")
        swOut.WriteLine("  <metadata xmlns:dc=""http://purl.org/dc/elements/1.1/"" xmlns:opf=""http://www.idpf.org/2007/opf"">")
        swOut.WriteLine("    <dc:title>" & sTitle & "</dc:title>")
        swOut.WriteLine("    <dc:language>ja</dc:language>")
        swOut.WriteLine("    <dc:creator>" & sAuthor & "</dc:creator>")
        swOut.WriteLine("    <dc:publisher>" & sPublisher & "</dc:publisher>")
        swOut.WriteLine("    <dc:description>" & sDescription & "</dc:description>")
        ' The identifier joins author, publisher, title and the current time from CStr(Now) with
        ' its colons removed. The time format follows the current culture, so the value can still
        ' contain spaces or slashes.
        swOut.WriteLine("    <dc:identifier id=""BookID"">" & sAuthor & sPublisher & sTitle & CStr(Now).Replace(":", "") & "</dc:identifier>")
        swOut.WriteLine("    <dc:date>" & sDate & "</dc:date>")
        swOut.WriteLine("    <meta property=""dcterms:modified"">" & sOpsDate & "</meta>")
        ' pre-paginated marks the book as fixed layout, which suits the one-image pages sized by
        ' their viewport.
        swOut.WriteLine("    <meta property=""rendition:layout"">pre-paginated</meta>")
        ' The loop starts at 1 and stops before the last slot, because slot 0 and the final slot
        ' of aSubject are both empty.
        For ix As Integer = 1 To UBound(aSubject) - 1
            swOut.WriteLine("<dc:subject>" & aSubject(ix) & "</dc:subject>")
        Next
        ' The content value must equal the id of the cover image item written further down, since
        ' both come from sCover.
        swOut.WriteLine("    <meta content=""" & sCover & """ name=""cover"" />")
        swOut.WriteLine("  </metadata>")
        swOut.WriteLine("  <manifest>")

        swOut.WriteLine("    <item id=""nav""")

        swOut.WriteLine("      href=""nav.xhtml""")
        swOut.WriteLine("      properties=""nav""")
        swOut.WriteLine("      media-type=""application/xhtml+xml"" />")

        swOut.WriteLine("    <item id=""coverpage""")
        swOut.WriteLine("      href=""titlepage.xhtml""")
        swOut.WriteLine("      media-type=""application/xhtml+xml"" />")


        For ix As Integer = 0 To UBound(aFile) - 2
            Dim gno As Integer = ix + 1
            fl_v1 = "0000" & gno.ToString
            fl_v1 = sRight(fl_v1, 4)
            fl_v2 = fl_v1 & ".xhtml"

            swOut.WriteLine("<item id=""page" & fl_v1 & """")
            swOut.WriteLine("      href=""page" & fl_v2 & """")
            swOut.WriteLine("      media-type=""application/xhtml+xml"" />")
        Next


        ' The cover image item uses its file name as its id. Its href points into images, and the
        ' cover-image property marks it as the book's cover.
        swOut.WriteLine("    <item id=""" & sCover & """")
        swOut.WriteLine("      href=""" & "images/" & sCover & """")
        swOut.WriteLine("      properties=""cover-image""")
        Dim fext As String = GetFileExt(sCover)
        ' The media type is chosen by comparing upper-case dotted extensions. Any extension not
        ' listed, for example ".BMP", gets an empty media-type.
        Select Case fext
            Case ".JPG", ".JPEG"
                fl_v1 = "image/jpeg"
            Case ".PNG"
                fl_v1 = "image/png"
            Case ".GIF"
                fl_v1 = "image/gif"
            Case ".SVG"
                fl_v1 = "image/svg+xml"
            Case Else
                fl_v1 = ""
        End Select
        swOut.WriteLine("      media-type=""" & fl_v1 & """ />")

        ' This walks the stored page image names in aFile(1) to aFile(n). Each id is the file name
        ' itself, for example page0001.jpg.
        For ix As Integer = 1 To UBound(aFile) - 1
            fext = GetFileExt(aFile(ix))
            Select Case fext
                Case ".JPG", ".JPEG"
                    fl_v1 = "image/jpeg"
                Case ".PNG"
                    fl_v1 = "image/png"
                Case ".GIF"
                    fl_v1 = "image/gif"
                Case ".SVG"
                    fl_v1 = "image/svg+xml"
                Case Else
                    fl_v1 = ""
            End Select
            swOut.WriteLine("    <item id=""" & aFile(ix) & """")
            swOut.WriteLine("      href=""" & "images/" & aFile(ix) & """")
            swOut.WriteLine("      media-type=""" & fl_v1 & """ />")
        Next


        swOut.WriteLine("  </manifest>")
        swOut.WriteLine("  <spine>")
        ' The spine sets the reading order: the cover page first, then the pages in number order.
        swOut.WriteLine("    <itemref idref=""coverpage"" linear=""yes"" />")
        For ix As Integer = 0 To UBound(aFile) - 2
            Dim gno As Integer = ix + 1
            fl_v1 = "0000" & gno.ToString
            fl_v1 = sRight(fl_v1, 4)
            fl_v2 = fl_v1 & ".xhtml"

            swOut.WriteLine("<itemref idref=""page" & fl_v1 & """ linear=""yes"" />")
        Next

        swOut.WriteLine("  </spine>")
        swOut.WriteLine("  <guide>")
        swOut.WriteLine("    <reference type=""cover"" title=""Cover"" href=""titlepage.xhtml"" />")
        swOut.WriteLine("  </guide>")
        swOut.WriteLine("</package>")
        swOut.Close()
        swOut = Nothing
        ''****************************************************************************
        'すべてのファイルをEPUBファイルにパッケージングする
        'まず、mimetypeを無圧縮で比頭に収める
        'その後、metainfとmichyoを圧縮で中に入れる
        ''''''''''''''''''''''''''''''''''''
        Form1.Label3.Text = "EPUBファイルを作成しています。"
        System.Windows.Forms.Application.DoEvents()

        Using zip1 As New Ionic.Zip.ZipFile
            Dim sEpubFile As String = Form1.TextBox2.Text
            zip1.AlternateEncoding = System.Text.Encoding.GetEncoding("shift_jis")
            ' The compression level is set to None before mimetype is added, so that entry is
            ' stored uncompressed. Because it is added before anything else, it is also the first
            ' entry in the archive.
            zip1.CompressionLevel = Ionic.Zlib.CompressionLevel.None
            ' This keeps the Windows-format time extra field out of the entry headers, the
            ' mimetype header included.
            zip1.EmitTimesInWindowsFormatWhenSaving = False
            sWork = mPath & "mimetype"    '比頭にパッケージング
            zip1.AddFile(sWork, "")

            ' Entries added from here on are compressed. The mimetype entry keeps the level that
            ' was in force when it was added.
            zip1.CompressionLevel = Ionic.Zlib.CompressionLevel.BestCompression
            sWork = mPath & "PRILEFEN"
            ' AddDirectory places the folder's contents under the given name inside the archive,
            ' giving entries such as PRILEFEN/page0001.xhtml.
            zip1.AddDirectory(sWork, "PRILEFEN")
            sWork = mPath & "META-INF"
            zip1.AddDirectory(sWork, "META-INF")

            '書庫に追加する
            zip1.Save(sEpubFile)
        End Using

        ' The scratch folder is removed only once the archive has been saved. An earlier exception
        ' skips this step.
        If System.IO.Directory.Exists(mPath) Then
            DeleteDirectory(mPath)
        End If


        Form1.Label3.Text = "作成が完了しました。"
        System.Windows.Forms.Application.DoEvents()

    End Sub

End Module
