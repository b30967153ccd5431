''' <summary>
''' Builds a fixed-layout EPUB 3 book from a folder of page images and a marker-tagged UTF-8 info
''' file, in one long procedure driven by the form's controls. DoVersion4 rebuilds a scratch folder
''' under the folder from GetMyPath and writes mimetype and META-INF/container.xml. It then reads
''' the info file named in TextBox1 for title, creator, publisher, description, dates, subjects and
''' cover name. Every other file in that file's folder, in sorted order, becomes a numbered XHTML
''' page with a renamed image copy, and the cover gets its own title page. The page count kept in
''' SCodes then drives the nav list, the OPF manifest and the right-to-left spine, and the scratch
''' folder is zipped to the path in TextBox2 and deleted.
''' </summary>
Module arieler04

    ''' <summary>
    ''' Runs the whole conversion in order, and each stage writes files that later stages rely on,
    ''' so the steps cannot be reordered. Exceptions from file access reach the caller, and the
    ''' scratch folder stays in place until the next run clears it.
    ''' </summary>
    Sub DoVersion4()
        Dim CssDir As String
        Dim ImageFile As String
        Dim ImagesDir As String
        Dim TmpDir, ConRoot, DocDir As String
        Dim FindText, sDate, sTitle As String

        Dim xINS As System.IO.StreamReader
        Dim xOUT As System.IO.StreamWriter
        Dim isHead, isWord As Boolean
        Dim tag, sModified As String
        Dim sData As String
        Dim Manifes() As String
        Dim SCodes() As String

        Dim sCreator, sPublisher, sCover, MnCont, keys() As String
        Dim Height, Width As Integer
        Dim isErr As Boolean

        Dim dirs() As String
        Dim fi_work1, Mystr, sDescription, DestFile As String
        Dim fi_no, tt, NxtPag As Integer
        Dim EpubZip As Ionic.Zip.ZipFile

        isErr = False
        ' keys and SCodes start with indices 0 and 1. Both fill from index 1 and always keep one
        ' empty slot at the end, so n entries leave UBound at n+1. Index 0 is never filled, which
        ' is why the readers below skip it.
        ReDim Preserve keys(1)
        ReDim Preserve Manifes(1)
        ReDim Preserve SCodes(1)

        sTitle = "" 'タイトル
        sCreator = "" 'クリエーター
        sDate = "" '作成日
        MnCont = ""
        sCover = ""
        sPublisher = "" '出版社名
        sDescription = "" '説明
        sModified = "" '更新日

        Form1.Label3.Text = "起動パスを取得しています。"
        System.Windows.Forms.Application.DoEvents()

        ' The concatenations below assume this path ends with a backslash.
        Dim path As String = GetMyPath()

        '一時作業フォルダの作成====================================================================
        TmpDir = path + "michyotmp\"
        ConRoot = TmpDir + "META-INF\"
        DocDir = TmpDir + "PRILEFEN\"
        CssDir = DocDir + "css\"
        ImagesDir = DocDir + "images\"

        Form1.Label3.Text = "作業フォルダを作成しています。"
        System.Windows.Forms.Application.DoEvents()

        ' Clearing a leftover folder matters because the zip step adds whole directories: stale
        ' pages from an earlier, longer book would otherwise be packed as well.
        If System.IO.Directory.Exists(TmpDir) Then
            DeleteDirectory(TmpDir)
        End If
        System.IO.Directory.CreateDirectory(TmpDir)
        System.IO.Directory.CreateDirectory(ConRoot)
        System.IO.Directory.CreateDirectory(DocDir)
        System.IO.Directory.CreateDirectory(ImagesDir)

        ' tagdata is filled from the same info file, and its pubMword, pubTword and pubPword
        ' supply the nav heading, the cover link text and the page title prefix below.
        tagdata.getAllTags(Form1.TextBox1.Text)

        '基本情報ファイルの作成===================================================================
        Form1.Label3.Text = "基本情報ファイルを作成しています。"
        System.Windows.Forms.Application.DoEvents()

        ImageFile = TmpDir + "mimetype"
        ' The text is written with Write, not WriteLine, through a shift_jis writer, which adds no
        ' byte-order mark. The file therefore holds exactly the 20 ASCII bytes of the media type,
        ' whereas the UTF-8 writers used elsewhere would put a BOM in front.
        xOUT = New System.IO.StreamWriter(ImageFile, False, System.Text.Encoding.GetEncoding("shift_jis"))
        xOUT.Write("application/epub+zip")
        xOUT.Close()
        xOUT = Nothing

        '必須のコンテナファイルを作成する=========================================================
        Form1.Label3.Text = "コンテナファイルを作成しています。"
        System.Windows.Forms.Application.DoEvents()

        ImageFile = ConRoot + "container.xml"
        xOUT = New System.IO.StreamWriter(ImageFile, False, System.Text.Encoding.GetEncoding("utf-8"))
        xOUT.WriteLine("<?xml version=""1.0"" encoding=""UTF-8"" ?>")
        xOUT.WriteLine("<container version=" + Chr(34) + "1.0" + Chr(34) + " xmlns=" + Chr(34) + "urn:oasis:names:tc:opendocument:xmlns:container" + Chr(34) + ">")
        xOUT.WriteLine("   <rootfiles>")
        ' This path must match the DocDir folder, the opf name used for the package file and the
        ' folder name added to the zip.
        xOUT.WriteLine("      <rootfile full-path=" + Chr(34) + "PRILEFEN/mcyof.opf" + Chr(34) + " media-type=" + Chr(34) + "application/oebps-package+xml" + Chr(34) + " />")
        xOUT.WriteLine("   </rootfiles>")
        xOUT.WriteLine("</container>")
        xOUT.Close()
        xOUT = Nothing

        '書籍情報を取得する XMLファイルから=======================================================
        FindText = Form1.TextBox1.Text
        fi_work1 = FindText
        isHead = True
        ' The first line of the info file has to start with ###ARIEL###. Otherwise the loop stops
        ' with an error message and the Sub returns before any page is written, leaving only
        ' mimetype and container.xml in the scratch folder.
        xINS = New System.IO.StreamReader(FindText, System.Text.Encoding.GetEncoding("UTF-8"))
        isErr = False

        Do While xINS.Peek() > -1
            Form1.Label3.Text = "書籍情報を解析しています。"
            System.Windows.Forms.Application.DoEvents()
            ImageFile = xINS.ReadLine()

            '行の先頭を調べる
            isWord = False
            ' Each line is classified by its first 11 characters, the exact length of every marker
            ' such as ###TITLE###. A line whose marker is not listed below is ignored.
            tag = sLeft(ImageFile, 11)
            ' isHead stays True only until the marker is found, so this test can fail only on the
            ' first line.
            If tag <> "###ARIEL###" And isHead = True Then
                Form1.Label3.Text = "入力ファイルが正しくありません。"
                isErr = True
                Exit Do
            End If

            If tag = "###ARIEL###" Then
                isHead = False
            End If

            '以下各行によって処理を行う
            If tag = "###TITLE###" Then 'タイトル
                ' Replace removes every occurrence of the marker in the line, and the value is
                ' what remains. If a marker line appears again, it overwrites the earlier value.
                sData = ImageFile.Replace("###TITLE###", "")
                ' Title, author, publisher, description and subjects are escaped for the XML files.
                sTitle = System.Security.SecurityElement.Escape(sData)
            End If
            If tag = "###CREAT###" Then 'クリエーター
                sData = ImageFile.Replace("###CREAT###", "")
                sCreator = System.Security.SecurityElement.Escape(sData)
            End If
            If tag = "###PUBLI###" Then '出版社名
                sData = ImageFile.Replace("###PUBLI###", "")
                sPublisher = System.Security.SecurityElement.Escape(sData)
            End If
            If tag = "###DESCR###" Then '説明
                sData = ImageFile.Replace("###DESCR###", "")
                sDescription = System.Security.SecurityElement.Escape(sData)
            End If
            If tag = "###ORIDA###" Then '作成日
                sData = ImageFile.Replace("###ORIDA###", "")
                ' Both dates go into dc:date and dcterms:modified exactly as written, without
                ' escaping, so they must already be in the form the OPF expects.
                sDate = sData
            End If
            If tag = "###OPSDA###" Then '更新日
                sData = ImageFile.Replace("###OPSDA###", "")
                sModified = sData
            End If
            If tag = "###SUBJE###" Then 'キーワード
                sData = ImageFile.Replace("###SUBJE###", "")
                ' Each subject fills the current last slot, and the array then grows by one. For
                ' example, two subjects fill keys(1) and keys(2) and leave UBound at 3.
                keys(UBound(keys)) = System.Security.SecurityElement.Escape(sData)
                ReDim Preserve keys(UBound(keys) + 1)
            End If


            If tag = "###COVER###" Then  'カバーファイル
                sData = ImageFile.Replace("###COVER###", "")
                sCover = sData
            End If
            If tag = "###CONTA###" Then  '目次ファイル
                sData = ImageFile.Replace("###CONTA###", "")
                MnCont = sData
            End If

            If tag = "###MWORD###" Then  '目次タイトル
                isWord = True
                ImageFile = ""
            End If
            If tag = "###TWORD###" Then  '章タイトル
                isWord = True
                ImageFile = ""
            End If
            If tag = "###PWORD###" Then  'ページタイトル
                isWord = True
                ImageFile = ""
            End If
        Loop
        xINS.Close()
        xINS = Nothing
        '=========================================================================================
        If isErr Then
            Exit Sub
        End If

        'ページにしたい名前を決定する=============================================================
        Form1.Label3.Text = "ファイルの一覧を作成しています。"
        System.Windows.Forms.Application.DoEvents()

        ' Pages are taken from the folder that holds the info file.
        ImageFile = System.IO.Path.GetDirectoryName(fi_work1)

        dirs = System.IO.Directory.GetFiles(ImageFile)
        ' Array.Sort orders the full paths with the default string comparer, and that order fixes
        ' the page numbers, so image names must sort in reading order.
        Array.Sort(dirs)

        For fi_no = 0 To dirs.Count - 1
            Dim strU1, strU2, strB, sPath As String

            sPath = System.IO.Path.GetFileName(fi_work1)
            strU1 = UCase(sPath)
            strU2 = UCase(sCover)

            sPath = dirs(fi_no)
            Mystr = IO.Path.GetFileName(sPath)
            strB = UCase(Mystr)

            ' The info file and the cover are skipped by a case-insensitive name match. Every
            ' other file in the folder becomes a page, whatever its type.
            If strB <> strU1 And strB <> strU2 Then
                ' The next page number is the current UBound of SCodes, so the first page is 1 and
                ' each finished page adds one.
                NxtPag = UBound(SCodes)

                Form1.Label3.Text = "ページ" + NxtPag.ToString + "を作成しています。"
                System.Windows.Forms.Application.DoEvents()

                ' The zero-padded number in Mystr names both the XHTML file and the copied image.
                ' Nav, manifest and spine rebuild the same padded form from their loop counters,
                ' so the padding must stay identical in all four places.
                Mystr = "0000" + NxtPag.ToString
                Mystr = sRight(Mystr, 4)
                ImageFile = DocDir + "page" + Mystr + ".xhtml"

                xOUT = New System.IO.StreamWriter(ImageFile, False, System.Text.Encoding.GetEncoding("utf-8"))
                xOUT.WriteLine("<?xml version=" + Chr(34) + "1.0" + Chr(34) + " encoding=" + Chr(34) + "utf-8" + Chr(34) + " standalone=" + Chr(34) + "no" + Chr(34) + "?>")
                xOUT.WriteLine("<!DOCTYPE html>")
                xOUT.WriteLine("<html xmlns=" + Chr(34) + "http://www.w3.org/1999/xhtml" + Chr(34) + " xml:lang=" + Chr(34) + "en" + Chr(34) + ">")
                xOUT.WriteLine("<head>")
                ' The title uses the unpadded number, while the file names use the padded one.
                xOUT.WriteLine("<title>" + sTitle + " " + tagdata.pubPword + NxtPag.ToString + "</title>")
                xOUT.WriteLine("<style type=" + Chr(34) + "text/css" + Chr(34) + ">")
                xOUT.WriteLine("@page {padding: 0pt; margin:0pt}")
                xOUT.WriteLine("body { text-align: center; padding:0pt; margin: 0pt; }")
                xOUT.WriteLine("div { margin: 0pt; padding: 0pt; width:100%; height:100%;}")
                xOUT.WriteLine("img.sgc {height: 100%}")
                xOUT.WriteLine("</style>")

                ' A file that cannot be read or copied throws: the page is closed first.
                Try
                    ' GetImageSize fills Width and Height, which become the viewport of this
                    ' fixed-layout page.
                    GetImageSize(Width, Height, sPath)

                    xOUT.WriteLine("<meta name=" + Chr(34) + "viewport" + Chr(34) + " content=" + Chr(34) + "width=" + Width.ToString + ", height=" + Height.ToString + Chr(34) + " />")
                    xOUT.WriteLine("</head>")
                    xOUT.WriteLine("<body>")
                    xOUT.WriteLine("<div>")
                    xOUT.WriteLine("<img src=" + Chr(34) + "images/page" + Mystr + System.IO.Path.GetExtension(sPath) + Chr(34) + " />")
                    xOUT.WriteLine("</div>")
                    xOUT.WriteLine("</body>")
                    xOUT.WriteLine("</html>")

                    Form1.Label3.Text = System.IO.Path.GetFileName(sPath) + "をコピーしています。"
                    System.Windows.Forms.Application.DoEvents()
                    DestFile = ImagesDir + "page" + Mystr + System.IO.Path.GetExtension(sPath)
                    ' The copy is renamed after the page number but keeps the original extension,
                    ' and that extension later selects the manifest media type.
                    System.IO.File.Copy(sPath, DestFile, True)
                Catch
                    xOUT.Close()
                    Throw
                End Try

                ' SCodes is extended only after both the page and its image succeed. It stores the
                ' renamed image file name, which becomes both the manifest id and the href.
                SCodes(UBound(SCodes)) = System.IO.Path.GetFileName(DestFile)
                ReDim Preserve SCodes(UBound(SCodes) + 1)
                System.Windows.Forms.Application.DoEvents()

                xOUT.Close()
                xOUT = Nothing
            End If
        Next
        'カバーファイルの作成=====================================================================
        Form1.Label3.Text = "カバーファイルを作成しています。"
        System.Windows.Forms.Application.DoEvents()

        ImageFile = DocDir + "titlepage.xhtml"
        xOUT = New System.IO.StreamWriter(ImageFile, False, System.Text.Encoding.GetEncoding("utf-8"))

        xOUT.WriteLine("<?xml version=""1.0"" encoding=""utf-8"" standalone=""no""?>")
        xOUT.WriteLine("<!DOCTYPE html>")
        xOUT.WriteLine("<html xmlns=""http://www.w3.org/1999/xhtml"" xml:lang=""en"">")
        xOUT.WriteLine("<head>")
        xOUT.WriteLine("<title>" + sTitle + "</title>")
        xOUT.WriteLine("<style type=" + Chr(34) + "text/css" + Chr(34) + ">")
        xOUT.WriteLine("@page {padding: 0pt; margin:0pt}")
        xOUT.WriteLine("body { text-align: center; padding:0pt; margin: 0pt; }")
        xOUT.WriteLine("div { margin: 0pt; padding: 0pt; width:100%; height:100%;}")
        xOUT.WriteLine("img.sgc {height: 100%}")
        xOUT.WriteLine("</style>")

        FindText = System.IO.Path.GetDirectoryName(fi_work1)
        ' GetDirectoryName of a file at a drive root already ends in a backslash, so one is added
        ' only when it is missing.
        If sRight(FindText, 1) <> "\" Then
            FindText = FindText + "\"
        End If


        ' sCover is a name relative to the info file's folder.
        ImageFile = FindText + sCover
        ' A cover that cannot be read throws: the cover page is closed first.
        Try
            ' The cover's size sets the viewport of the title page, just as for ordinary pages.
            GetImageSize(Width, Height, ImageFile)
        Catch
            xOUT.Close()
            Throw
        End Try

        xOUT.WriteLine("<meta name=" + Chr(34) + "viewport" + Chr(34) + " content=" + Chr(34) + "width=" + Width.ToString + ", height=" + Height.ToString + Chr(34) + " />")
        xOUT.WriteLine("</head>")
        xOUT.WriteLine("<body>")
        xOUT.WriteLine("<div>")
        xOUT.WriteLine("<img src=" + Chr(34) + "images/cover" + System.IO.Path.GetExtension(ImageFile) + Chr(34) + " />")
        xOUT.WriteLine("</div>")
        xOUT.WriteLine("</body>")
        xOUT.WriteLine("</html>")

        xOUT.Close()
        xOUT = Nothing

        Form1.Label3.Text = "カバーファイルをコピーしています。"
        System.Windows.Forms.Application.DoEvents()
        DestFile = ImagesDir + "cover" + System.IO.Path.GetExtension(ImageFile)
        ' The cover is copied under the fixed name cover plus its extension, so it cannot collide
        ' with the page images, which all start with page.
        System.IO.File.Copy(ImageFile, DestFile, True)

        ' From here on sCover is the renamed file, for example cover.jpg. It serves as the
        ' manifest id and the cover meta content.
        sCover = "cover" + System.IO.Path.GetExtension(ImageFile)

        'ナビファイルの作成=======================================================================
        Form1.Label3.Text = "ナビファイルを作成しています。"
        System.Windows.Forms.Application.DoEvents()

        ImageFile = DocDir + "nav.xhtml"
        xOUT = New System.IO.StreamWriter(ImageFile, False, System.Text.Encoding.GetEncoding("utf-8"))

        xOUT.WriteLine("<?xml version=" + Chr(34) + "1.0" + Chr(34) + " encoding=" + Chr(34) + "utf-8" + Chr(34) + "?>")
        xOUT.WriteLine("<!DOCTYPE html>")
        xOUT.WriteLine("<html xmlns=" + Chr(34) + "http://www.w3.org/1999/xhtml" + Chr(34))
        xOUT.WriteLine(" xmlns:epub=" + Chr(34) + "http://www.idpf.org/2007/ops" + Chr(34))
        xOUT.WriteLine(" xml:lang=" + Chr(34) + "ja" + Chr(34) + ">")
        xOUT.WriteLine("  <head>")
        xOUT.WriteLine("    <title>" + tagdata.pubMword + "</title>")
        xOUT.WriteLine("  </head>")
        xOUT.WriteLine("  <body>")
        xOUT.WriteLine("    <nav epub:type=" + Chr(34) + "toc" + Chr(34) + ">")
        xOUT.WriteLine("       <h1>" + tagdata.pubMword + "</h1>")
        xOUT.WriteLine("       <ol>")

        ' The cover page is always the first nav entry, labelled with pubTword.
        xOUT.WriteLine("        <li><a href=" + Chr(34) + "titlepage.xhtml" + Chr(34) + ">" + tagdata.pubTword + "</a></li>")

        ' With n pages UBound(SCodes) is n+1, so tt runs from 0 to n-1 and NxtPag from 1 to n.
        ' With no pages the loop is empty, and the nav lists only the cover.
        For tt = 0 To UBound(SCodes) - 2
            Dim nows As String

            NxtPag = tt + 1

            Mystr = "0000" + NxtPag.ToString
            Mystr = sRight(Mystr, 4)
            nows = Mystr + ".xhtml"

            xOUT.WriteLine("<li><a href=" + Chr(34) + "page" + nows + Chr(34) + ">" + tagdata.pubPword + Mystr + "</a></li>")
        Next

        xOUT.WriteLine("       </ol>")
        xOUT.WriteLine("    </nav>")
        xOUT.WriteLine("  </body>")
        xOUT.WriteLine("</html>")

        xOUT.Close()
        xOUT = Nothing

        'オプションファイルの作成=================================================================
        Form1.Label3.Text = "オプションファイルを作成しています。"
        System.Windows.Forms.Application.DoEvents()

        ImageFile = DocDir + "mcyof.opf"
        xOUT = New System.IO.StreamWriter(ImageFile, False, System.Text.Encoding.GetEncoding("utf-8"))

        xOUT.WriteLine("<?xml version=" + Chr(34) + "1.0" + Chr(34) + " encoding=" + Chr(34) + "UTF-8" + Chr(34) + " ?>")
        xOUT.WriteLine("<package version=" + Chr(34) + "3.0" + Chr(34) + " unique-identifier=" + Chr(34) + "BookID" + Chr(34) + " xmlns=" + Chr(34) + "http://www.idpf.org/2007/opf" + Chr(34))
        xOUT.WriteLine("  prefix=" + Chr(34) + "rendition: http://www.idpf.org/vocab/rendition/#" + Chr(34) + ">")
        xOUT.WriteLine("  <metadata xmlns:dc=" + Chr(34) + "http://purl.org/dc/elements/1.1/" + Chr(34) + " xmlns:opf=" + Chr(34) + "http://www.idpf.org/2007/opf" + Chr(34) + ">")
        xOUT.WriteLine("    <dc:title>" + sTitle + "</dc:title>")
        xOUT.WriteLine("    <dc:language>ja</dc:language>")
        xOUT.WriteLine("    <dc:creator>" + sCreator + "</dc:creator>")
        xOUT.WriteLine("    <dc:publisher>" + sPublisher + "</dc:publisher>")
        xOUT.WriteLine("    <dc:description>" + sDescription + "</dc:description>")
        ' The identifier joins creator, publisher, title and the current time as text with colons
        ' removed. Each build of the same book therefore gets a new id, and the time format
        ' follows the current culture.
        xOUT.WriteLine("    <dc:identifier id=" + Chr(34) + "BookID" + Chr(34) + ">" + sCreator + sPublisher + sTitle + CStr(Now()).Replace(":", "") + "</dc:identifier>")
        xOUT.WriteLine("    <dc:date>" + sDate + "</dc:date>")
        xOUT.WriteLine("    <meta property=" + Chr(34) + "dcterms:modified" + Chr(34) + ">" + sModified + "</meta>")
        xOUT.WriteLine("    <meta property=" + Chr(34) + "rendition:layout" + Chr(34) + ">pre-paginated</meta>")


        ' The loop starts at 1 because keys(0) is never filled, and it stops before the empty last
        ' slot.
        For tt = 1 To UBound(keys) - 1
            xOUT.WriteLine("<dc:subject>" + keys(tt) + "</dc:subject>")
        Next

        ' content must equal the manifest id written for the cover image below, which is sCover as
        ' renamed above.
        xOUT.WriteLine("    <meta content=" + Chr(34) + sCover + Chr(34) + " name=" + Chr(34) + "cover" + Chr(34) + " />")


        xOUT.WriteLine("  </metadata>")
        xOUT.WriteLine("  <manifest>")
        xOUT.WriteLine("    <item id=" + Chr(34) + "nav" + Chr(34))
        xOUT.WriteLine("      href=" + Chr(34) + "nav.xhtml" + Chr(34))
        xOUT.WriteLine("      properties=" + Chr(34) + "nav" + Chr(34))
        xOUT.WriteLine("      media-type=" + Chr(34) + "application/xhtml+xml" + Chr(34) + " />")

        xOUT.WriteLine("    <item id=" + Chr(34) + "coverpage" + Chr(34))
        xOUT.WriteLine("      href=" + Chr(34) + "titlepage.xhtml" + Chr(34))
        xOUT.WriteLine("      media-type=" + Chr(34) + "application/xhtml+xml" + Chr(34) + " />")

        ' This uses the same counter arithmetic as the nav loop, so each id matches a file written
        ' in the page loop and an idref in the spine.
        For tt = 0 To UBound(SCodes) - 2

            Dim nows As String

            NxtPag = tt + 1

            Mystr = "0000" + NxtPag.ToString
            Mystr = sRight(Mystr, 4)
            nows = Mystr + ".xhtml"

            xOUT.WriteLine("<item id=" + Chr(34) + "page" + Mystr + Chr(34))
            xOUT.WriteLine("      href=" + Chr(34) + "page" + nows + Chr(34))
            xOUT.WriteLine("      media-type=" + Chr(34) + "application/xhtml+xml" + Chr(34) + " />")
        Next

        xOUT.WriteLine("    <item id=" + Chr(34) + sCover + Chr(34))
        xOUT.WriteLine("      href=" + Chr(34) + "images/" + sCover + Chr(34))
        xOUT.WriteLine("      properties=" + Chr(34) + "cover-image" + Chr(34))
        ' The media type comes from the cover's extension. Select matches only the upper-case
        ' forms listed, and any other value writes an empty media-type.
        ImageFile = GetFileExt(sCover)
        Select Case ImageFile
            Case ".JPG", ".JPEG"
                Mystr = "image/jpeg"
            Case ".PNG"
                Mystr = "image/png"
            Case ".GIF"
                Mystr = "image/gif"
            Case ".SVG"
                Mystr = "image/svg+xml"
            Case Else
                Mystr = ""
        End Select
        xOUT.WriteLine("      media-type=" + Chr(34) + Mystr + Chr(34) + " />")

        ' The loop runs from 1 to n over the filled SCodes slots. Each image uses its file name as
        ' id, and because that name keeps its extension it differs from the page ids of the XHTML
        ' items.
        For tt = 1 To UBound(SCodes) - 1
            ImageFile = GetFileExt(SCodes(tt))
            Select Case ImageFile
                Case ".JPG", ".JPEG"
                    Mystr = "image/jpeg"
                Case ".PNG"
                    Mystr = "image/png"
                Case ".GIF"
                    Mystr = "image/gif"
                Case ".SVG"
                    Mystr = "image/svg+xml"
                Case Else
                    Mystr = ""
            End Select
            xOUT.WriteLine("    <item id=" + Chr(34) + SCodes(tt) + Chr(34))
            xOUT.WriteLine("      href=" + Chr(34) + "images/" + SCodes(tt) + Chr(34))
            xOUT.WriteLine("      media-type=" + Chr(34) + Mystr + Chr(34) + " />")
        Next

        xOUT.WriteLine("  </manifest>")
        ' Pages are read right to left, with the cover page first and the pages after it in number
        ' order.
        xOUT.WriteLine("  <spine page-progression-direction=" + Chr(34) + "rtl" + Chr(34) + ">")
        xOUT.WriteLine("    <itemref idref=" + Chr(34) + "coverpage" + Chr(34) + " linear=" + Chr(34) + "yes" + Chr(34) + " />")

        For tt = 0 To UBound(SCodes) - 2

            Dim nows As String

            NxtPag = tt + 1

            Mystr = "0000" + NxtPag.ToString
            Mystr = sRight(Mystr, 4)
            nows = Mystr + ".xhtml"

            xOUT.WriteLine("<itemref idref=" + Chr(34) + "page" + Mystr + Chr(34) + " linear=" + Chr(34) + "yes" + Chr(34) + " />")
        Next

        xOUT.WriteLine("  </spine>")
        xOUT.WriteLine("  <guide>")
        xOUT.WriteLine("    <reference type=" + Chr(34) + "cover" + Chr(34) + " title=" + Chr(34) + "Cover" + Chr(34) + " href=" + Chr(34) + "titlepage.xhtml" + Chr(34) + " />")
        xOUT.WriteLine("  </guide>")
        xOUT.WriteLine("</package>")
        xOUT.Close()
        xOUT = Nothing

        'EPUBファイル作成=========================================================================
        Form1.Label3.Text = "EPUBファイルを作成しています。"
        System.Windows.Forms.Application.DoEvents()

        ' Using disposes the zip object after Save, including when Save throws.
        EpubZip = New Ionic.Zip.ZipFile

        Using EpubZip
            Dim builtFpath As String = Form1.TextBox2.Text
            '文字コードをShiftJisに設定(和名称を含む場合の対応)
            EpubZip.AlternateEncoding = System.Text.Encoding.GetEncoding("shift_jis")
            '無圧縮
            EpubZip.CompressionLevel = Ionic.Zlib.CompressionLevel.None
            '更新日時を保存しない
            EpubZip.EmitTimesInWindowsFormatWhenSaving = False

            '最初に無圧縮で[mimetype]を格納
            Dim fname1 As String = TmpDir + "mimetype"
            ' The empty archive folder puts mimetype at the archive root, and adding it before
            ' anything else makes it the first entry.
            EpubZip.AddFile(fname1, "")

            '以下は圧縮率を最大に
            EpubZip.CompressionLevel = Ionic.Zlib.CompressionLevel.BestCompression

            'EPUBに必要なディレクトリを追加
            Dim xFn2 As String = TmpDir + "PRILEFEN"
            Dim xFn3 As String = TmpDir + "META-INF"
            ' Each folder is added with its whole tree under the given name, so zip paths start
            ' with PRILEFEN/ and META-INF/, matching the rootfile path in container.xml.
            EpubZip.AddDirectory(xFn2, "PRILEFEN")
            EpubZip.AddDirectory(xFn3, "META-INF")

            'しめ
            EpubZip.Save(builtFpath)

        End Using

        '一時作業フォルダは用が済んだら削除する
        If System.IO.Directory.Exists(TmpDir) Then
            ' This point is reached only when every step succeeded. After an exception the folder
            ' stays until the next run removes it at the start.
            DeleteDirectory(TmpDir)
        End If
        '==========================================================================================
        Form1.Label3.Text = "作成が完了しました。"
        System.Windows.Forms.Application.DoEvents()

    End Sub

End Module
