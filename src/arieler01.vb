''' <summary>
''' Converts a tagged UTF-8 text manuscript, named in Form1.TextBox1, into an EPUB package saved at
''' the path in Form1.TextBox2. DoVersion1 rebuilds a work folder beside the program and reads the
''' manuscript once. That pass writes main.xhtml and collects metadata, chapter headings and image
''' names into local variables and arrays. The title, nav, ncx, cover, package and stylesheet files
''' are then written from what was collected, zipped together, and the work folder is deleted.
''' Progress is shown in Form1.Label3, with DoEvents after each step, and CombineInside guards every
''' image copy by keeping the resolved path inside its folder.
''' </summary>
Module arieler01
    ''' <summary>
    ''' Runs the whole conversion in a fixed order: folders, then mimetype and container.xml, then
    ''' main.xhtml. main.xhtml must finish first because every later file uses the titles, subjects,
    ''' chapters and image names gathered while it is written. If the manuscript's first line lacks
    ''' the ###ARIEL### marker, the method stops after closing main.xhtml, leaving the work folder
    ''' in place and writing no EPUB.
    ''' </summary>
    Public Sub DoVersion1()

        Dim fpath As String
        Dim stwpath As String
        Dim sr As System.IO.StreamReader
        Dim itmp As String
        Dim bk1 As Boolean
        Dim sw As System.IO.StreamWriter
        Dim chptk As Integer
        Dim chpt() As String
        Dim imglnk() As String
        Dim subje() As String
        Dim iuid As String
        Dim iTitle As String
        Dim epubpath As String
        Dim iCreat As String
        Dim iPubli As String
        Dim iDescr As String
        Dim iOriDa As String
        Dim iOPSDa As String
        Dim istrg As String
        Dim sf As Boolean
        Dim iCover As String
        Dim iConta As String
        Dim ifullp As Boolean
        Dim ltkyp As Boolean
        Dim popen As Boolean
        Dim vl As String
        Dim sl As String
        Dim vr As String
        Dim sr2 As String
        ' Set when the first line fails the marker check; read after the loop to skip every
        ' remaining output file.
        Dim nofile As Boolean
        nofile = False
        ' The three arrays start with two slots so ReDim Preserve never meets an empty array.
        ' Chapter and image names fill indexes from 1 upward and subjects from 2 upward. The top
        ' slot of chpt and imglnk is always the empty one waiting for the next entry.
        ReDim subje(1)
        ReDim chpt(1)
        ReDim imglnk(1)
        iTitle = ""
        iCreat = ""
        iOriDa = ""
        iConta = ""
        iCover = ""
        iPubli = ""
        iDescr = ""
        iOPSDa = ""
        Form1.Label3.Text = "起動パスを取得しています。"
        System.Windows.Forms.Application.DoEvents()
        Dim mainP As String
        mainP = Inners.GetMyPath()
        Dim workP As String
        Dim metainfP As String
        Dim miblcksP As String
        Dim csspath As String
        Dim imgpath As String
        workP = mainP & "michyotmp\"
        metainfP = workP & "META-INF\"
        miblcksP = workP & "PRILEFEN\"
        csspath = miblcksP & "css\"
        imgpath = miblcksP & "images\"
        Form1.Label3.Text = "作業フォルダを作成しています。"
        System.Windows.Forms.Application.DoEvents()
        ' A folder left by an earlier run, including one abandoned after a failed conversion, is
        ' removed so stale pages or images cannot reach the archive, since the zip step adds whole
        ' folders.
        If System.IO.Directory.Exists(workP) = True Then
            Inners.DeleteDirectory(workP)
        End If
        System.IO.Directory.CreateDirectory(workP)
        System.IO.Directory.CreateDirectory(metainfP)
        System.IO.Directory.CreateDirectory(miblcksP)
        System.IO.Directory.CreateDirectory(csspath)
        System.IO.Directory.CreateDirectory(imgpath)
        'タグ文字列初期化
        tagdata.getAllTags(Form1.TextBox1.Text)
        'mimetype
        Form1.Label3.Text = "基本情報ファイルを作成しています。"
        System.Windows.Forms.Application.DoEvents()
        fpath = workP & "mimetype"
        ' The mimetype file holds only the ASCII media type, so the chosen encoding does not
        ' change its bytes; it is later stored first and uncompressed in the archive.
        sw = New System.IO.StreamWriter(fpath, False, System.Text.Encoding.GetEncoding("shift_jis"))
        sw.Write("application/epub+zip")
        sw.Close()
        sw = Nothing
        'container.xml
        Form1.Label3.Text = "コンテナファイルを作成しています。"
        System.Windows.Forms.Application.DoEvents()
        fpath = metainfP & "container.xml"
        sw = New System.IO.StreamWriter(fpath, False, System.Text.Encoding.GetEncoding("utf-8"))
        sw.WriteLine("<?xml version=""1.0"" encoding=""UTF-8"" ?>")
        sw.WriteLine("<container version=""1.0"" xmlns=""urn:oasis:names:tc:opendocument:xmlns:container"">")
        sw.WriteLine("   <rootfiles>")
        ' This path must match the folder name given to AddDirectory in the zip step and the
        ' package file name bravotec.opf written later.
        sw.WriteLine("      <rootfile full-path=""PRILEFEN/bravotec.opf"" media-type=""application/oebps-package+xml"" />")
        sw.WriteLine("   </rootfiles>")
        sw.WriteLine("</container>")
        sw.Close()
        sw = Nothing
        stwpath = Form1.TextBox1.Text
        fpath = miblcksP & "main.xhtml"
        sw = New System.IO.StreamWriter(fpath, False, System.Text.Encoding.GetEncoding("utf-8"))
        ' bk1 is True only while the first line is read, the one line checked for the ###ARIEL###
        ' marker.
        bk1 = True
        sr = New System.IO.StreamReader(stwpath, System.Text.Encoding.GetEncoding("UTF-8"))
        ltkyp = False   '前の行のcharを見るフラグ（画像の連続処理関連
        ' A copy that fails, or an image name outside the folder, throws: both files are closed first.
        Try
        While sr.Peek > -1
            Form1.Label3.Text = "メインファイルを作成しています。"
            System.Windows.Forms.Application.DoEvents()
            ' Every tag branch below clears itmp to "", so the paragraph code treats a consumed
            ' tag line like a blank line.
            itmp = sr.ReadLine
            sf = False  'タグ行を変換したか
            '処理分岐
            '最初の行が　###ARIEL###　を確認する
            '###ARIEL###タグは置き換え、html出力開始
            '###TITLE###　連結タイトル
            '###CREAT###　連結著者
            '###PUBLI###　連結出版社
            '###DESCR###　連結解説
            '###ORIDA###　連結、原稿作成日
            '###SUBJE###　連結、Subject
            '###COVER###　画像クリップ　カバー
            '###CONTA###　連結、収録著作物ソース
            '###CHAPT###　章　見出しタグ目次に設定
            '###IMGLE###　画像クリップ改行なし、左
            '###IMGRI###　画像クリップ改行なし、右
            '###IMGWF###　画像クリップ改行あり、通常
            '###IMGHF###　画像クリップ改行あり、全ページ
            '###MWORD### 行中の文字列を置換　パラメータ有り　開始0　句点　**********未処理
            '###TWORD###　行中の文字列を置換　パラメータ有り　終了点3　置換後の文字列　********************未処理
            '###PWORD###　この行終了まで処理　********************未処理
            '###RUBIS###　ルビ　●＝開始　:.=範囲終了　;=≪≫終了
            '###OPSDA###最終更新日時

            vl = Inners.sLeft(itmp, 11)
            ' vl holds the first 11 characters, the exact length of a ###NAME### tag, and each
            ' branch compares it to one tag; the text after the tag is that tag's parameter. On
            ' the first line only, anything but ###ARIEL### ends the loop, so main.xhtml then gets
            ' just its closing tags.
            If vl <> "###ARIEL###" And bk1 = True Then
                Form1.Label3.Text = "入力ファイルが正しくありません。"
                nofile = True
                Exit While
            End If
            ' The marker line writes the XHTML head, linking the stylesheet that is generated near
            ' the end of the method.
            If vl = "###ARIEL###" Then
                ''html開始タグ記述
                sw.WriteLine("<?xml version=""1.0"" encoding=""utf-8""?>")
                sw.WriteLine("<!DOCTYPE html>")
                sw.WriteLine("<html xmlns=""http://www.w3.org/1999/xhtml""")
                sw.WriteLine(" xmlns:epub=""http://www.idpf.org/2007/ops""")
                sw.WriteLine(" xml:lang=""ja"">")
                sw.WriteLine("<head>")
                sw.WriteLine("<link rel=""stylesheet"" type=""text/css"" href=""css/prilefen.css"" />")
                sw.WriteLine("</head>")
                sw.WriteLine("<body>")
                sf = True
                itmp = ""
            End If
            ' Title, author, publisher, description, subjects and source are escaped for the XML files.
            If vl = "###TITLE###" Then
                ' Replace removes the tag text wherever it occurs in the line, and everything
                ' left, spaces included, becomes the value.
                sl = itmp.Replace("###TITLE###", "")
                iTitle = System.Security.SecurityElement.Escape(sl)
                sf = True
                itmp = ""
            End If
            If vl = "###CREAT###" Then
                sl = itmp.Replace("###CREAT###", "")
                iCreat = System.Security.SecurityElement.Escape(sl)
                sf = True
                itmp = ""
            End If
            If vl = "###PUBLI###" Then
                sl = itmp.Replace("###PUBLI###", "")
                iPubli = System.Security.SecurityElement.Escape(sl)
                sf = True
                itmp = ""
            End If
            If vl = "###DESCR###" Then
                sl = itmp.Replace("###DESCR###", "")
                iDescr = System.Security.SecurityElement.Escape(sl)
                sf = True
                itmp = ""
            End If
            ' The creation date is kept unescaped and written as given into title.xhtml and the
            ' package's dc:date element.
            If vl = "###ORIDA###" Then
                sl = itmp.Replace("###ORIDA###", "")
                iOriDa = sl
                sf = True
                itmp = ""
            End If
            ' The last-modified value is kept unescaped and used only for the package's
            ' dcterms:modified meta.
            If vl = "###OPSDA###" Then
                sl = itmp.Replace("###OPSDA###", "")
                iOPSDa = sl
                sf = True
                itmp = ""
            End If
            If vl = "###SUBJE###" Then
                sl = itmp.Replace("###SUBJE###", "")
                ' The array grows before the value is stored, so the first subject lands at index
                ' 2 and UBound(subje) is always the last subject; with no subjects UBound stays 1.
                ReDim Preserve subje(UBound(subje) + 1)
                subje(UBound(subje)) = System.Security.SecurityElement.Escape(sl)
                sf = True
                itmp = ""
            End If
            ' The cover is copied from the manuscript's folder into images under the same name.
            ' iCover keeps the raw name for the cover page, the cover meta and the manifest id.
            If vl = "###COVER###" Then
                Form1.Label3.Text = "表紙画像をコピーしています。"
                System.Windows.Forms.Application.DoEvents()
                sl = itmp.Replace("###COVER###", "")
                iCover = sl
                sr2 = System.IO.Path.GetDirectoryName(stwpath)
                ' GetDirectoryName gives no trailing separator except for a drive root such as
                ' C:\, so the backslash is added only when missing; CombineInside joins by plain
                ' concatenation and needs it.
                If Inners.sRight(sr2, 1) <> "\" Then
                    sr2 = sr2 & "\"
                End If
                sr2 = CombineInside(sr2, sl)
                vr = CombineInside(imgpath, sl)
                ' Overwrite is on, so a file name repeated in the manuscript replaces the earlier
                ' copy instead of throwing.
                System.IO.File.Copy(sr2, vr, True)
                System.Windows.Forms.Application.DoEvents()
                sf = True
                itmp = ""
            End If
            If vl = "###CONTA###" Then
                sl = itmp.Replace("###CONTA###", "")
                iConta = System.Security.SecurityElement.Escape(sl)
                sf = True
                itmp = ""
            End If
            ' An open paragraph is closed first so the heading never sits inside a <p>.
            If vl = "###CHAPT###" Then
                If popen = True Then
                    sw.WriteLine("</p>")
                    popen = False
                End If
                ' chptk is the current top index, the spare empty slot, so the first heading gets
                ' anchor chapt1 and index 1, and the array then grows to keep a spare. Example:
                ' before the third heading UBound is 3, so the anchor is chapt3 and UBound becomes
                ' 4. nav and ncx loop from 1 to UBound-1 and so rebuild the same anchor numbers.
                chptk = UBound(chpt)
                sl = "<span id=""chapt" & chptk.ToString() & """></span>"
                sw.WriteLine(sl)
                sl = itmp.Replace("###CHAPT###", "")
                ' The heading text is stored and written exactly as it follows the tag, without
                ' escaping.
                chpt(chptk) = sl
                ReDim Preserve chpt(UBound(chpt) + 1)
                itmp = "<h3>" & sl & "</h3>"
                sw.WriteLine(itmp)
                itmp = ""
            End If
            ' Left-floated image: the file is copied, its name is recorded for the manifest and
            ' the img tag is written. ltkyp is set so the next text line stays in the paragraph
            ' that is already open.
            If vl = "###IMGLE###" Then
                sl = itmp.Replace("###IMGLE###", "")
                Form1.Label3.Text = sl & "をコピーしています。"
                System.Windows.Forms.Application.DoEvents()
                sr2 = System.IO.Path.GetDirectoryName(stwpath)
                If Inners.sRight(sr2, 1) <> "\" Then
                    sr2 = sr2 & "\"
                End If
                sr2 = CombineInside(sr2, sl)
                vr = CombineInside(imgpath, sl)
                chptk = UBound(imglnk)
                imglnk(chptk) = sl
                ReDim Preserve imglnk(UBound(imglnk) + 1)
                System.IO.File.Copy(sr2, vr, True)
                System.Windows.Forms.Application.DoEvents()
                sl = "<img src=""images/" & sl & """ class=""left"" />"
                sw.WriteLine(sl)
                itmp = ""
                ltkyp = True
            End If
            ' Same steps as the left image, with class right so the stylesheet floats it to the
            ' right.
            If vl = "###IMGRI###" Then
                sl = itmp.Replace("###IMGRI###", "")
                Form1.Label3.Text = sl & "をコピーしています。"
                System.Windows.Forms.Application.DoEvents()
                sr2 = System.IO.Path.GetDirectoryName(stwpath)
                If Inners.sRight(sr2, 1) <> "\" Then
                    sr2 = sr2 & "\"
                End If
                sr2 = CombineInside(sr2, sl)
                vr = CombineInside(imgpath, sl)
                chptk = UBound(imglnk)
                imglnk(chptk) = sl
                ReDim Preserve imglnk(UBound(imglnk) + 1)
                System.IO.File.Copy(sr2, vr, True)
                System.Windows.Forms.Application.DoEvents()
                sl = "<img src=""images/" & sl & """ class=""right"" />"
                sw.WriteLine(sl)
                itmp = ""
                ltkyp = True
            End If
            ' Full-width image after a line break; the stylesheet's img.full rule clears both
            ' floats and sets width to 100%.
            If vl = "###IMGWF###" Then
                sl = itmp.Replace("###IMGWF###", "")
                Form1.Label3.Text = sl & "をコピーしています。"
                System.Windows.Forms.Application.DoEvents()
                sr2 = System.IO.Path.GetDirectoryName(stwpath)
                If Inners.sRight(sr2, 1) <> "\" Then
                    sr2 = sr2 & "\"
                End If
                sr2 = CombineInside(sr2, sl)
                vr = CombineInside(imgpath, sl)
                chptk = UBound(imglnk)
                imglnk(chptk) = sl
                ReDim Preserve imglnk(UBound(imglnk) + 1)
                System.IO.File.Copy(sr2, vr, True)
                System.Windows.Forms.Application.DoEvents()
                sl = "<br /><img src=""images/" & sl & """ class=""full"" />"
                sw.WriteLine(sl)
                itmp = ""
                ltkyp = True
            End If
            ' Whole-page image wrapped in a div whose stylesheet rule forces a page break before
            ' it and sets its height to the page.
            If vl = "###IMGHF###" Then
                sl = itmp.Replace("###IMGHF###", "")
                Form1.Label3.Text = sl & "をコピーしています。"
                System.Windows.Forms.Application.DoEvents()
                sr2 = System.IO.Path.GetDirectoryName(stwpath)
                If Inners.sRight(sr2, 1) <> "\" Then
                    sr2 = sr2 & "\"
                End If
                sr2 = CombineInside(sr2, sl)
                vr = CombineInside(imgpath, sl)
                chptk = UBound(imglnk)
                imglnk(chptk) = sl
                ReDim Preserve imglnk(UBound(imglnk) + 1)
                System.IO.File.Copy(sr2, vr, True)
                System.Windows.Forms.Application.DoEvents()
                sl = "<center><div class=""himg""><img src=""images/" & sl & """ class=""himg"" /></div></center>"
                sw.WriteLine(sl)
                itmp = ""
                ltkyp = True
            End If
            ' These three tags are consumed with no output, and their parameters are dropped.
            If vl = "###MWORD###" Then
                sf = True
                itmp = ""
            End If
            If vl = "###TWORD###" Then
                'to num,
                sf = True
                itmp = ""
            End If
            If vl = "###PWORD###" Then
                'this line
                sf = True
                itmp = ""
            End If
            ' A blank line, or any line a tag consumed, sets ifullp so the next text line starts a
            ' new paragraph; text lines in between join the open one.
            If itmp = "" Then
                ifullp = True
            Else
                If ifullp = True Then
                    ' A new paragraph closes the previous one unless the last line was an image,
                    ' in which case the open <p> stays. Example: "文A", "", "文B" gives <p>, 文A,
                    ' </p>, <p>, 文B. With an ###IMGLE### line in place of the blank, 文B follows
                    ' the img inside the same <p>.
                    If popen = True And Not ltkyp Then
                        sw.WriteLine("</p>")
                        popen = False
                    End If
                    If popen = False Then
                        sw.WriteLine("<p>")
                        popen = True
                    End If
                Else
                    ' A continuation line that starts with a full-width space or 「 gets a <br />
                    ' with no newline, so it begins a new visual line; other continuation lines
                    ' run on.
                    vr = Inners.sLeft(itmp, 1)
                    If vr = "　" Or vr = "「" Then
                        sw.Write("<br />")
                    End If
                End If
                ' Ruby markup is converted first and emphasis second, on text lines only, just
                ' before output.
                itmp = Inners.DoRuby(itmp)
                itmp = Inners.DoStrong(itmp)
                sw.WriteLine(itmp)
                ' Any text line ends the image-following state, so only the first text line after
                ' an image skips closing the paragraph.
                ltkyp = False
                If sf = False Then
                    ifullp = False
                End If
            End If
            bk1 = False
        End While
        Catch
            ' The work folder stays on disk here and is deleted at the start of the next run.
            sr.Close()
            sw.Close()
            Throw
        End Try
        ' Closes the last paragraph; the block of full-width spaces and breaks that follows pads
        ' the end of the text.
        If popen = True Then
            sw.WriteLine("</p>")
            popen = False
        End If

        sw.WriteLine("<p>　<br />　<br />　<br />　<br />　<br />　<br />　<br />　<br />　<br />　<br /></p>")
        sw.WriteLine("</body>")
        sw.WriteLine("</html>")
        sr.Close()
        sr = Nothing
        sw.Close()
        sw = Nothing
        ' Reached after main.xhtml is closed even on a bad first line, so that file exists in the
        ' work folder but nothing else is built.
        If nofile = True Then
            Exit Sub
        End If
        'タイトルファイル作成
        Form1.Label3.Text = "タイトルファイルを作成しています。"
        System.Windows.Forms.Application.DoEvents()
        fpath = miblcksP & "title.xhtml"
        sw = New System.IO.StreamWriter(fpath, False, System.Text.Encoding.GetEncoding("utf-8"))
        sw.WriteLine("<?xml version=""1.0"" encoding=""utf-8""?>")
        sw.WriteLine("<html xmlns=""http://www.w3.org/1999/xhtml""")
        sw.WriteLine(" xmlns:epub=""http://www.idpf.org/2007/ops""")
        sw.WriteLine(" xml:lang=""ja"">")
        sw.WriteLine("  <head>")
        sw.WriteLine("    <meta name=""generator"" content=""HTML Tidy for FreeBSD (vers 25 March 2009), see www.w3.org"" />")
        sw.WriteLine("    <title>Title Page</title>")
        sw.WriteLine("    <link rel=""stylesheet"" href=""css/prilefen.css"" type=""text/css"" />")
        sw.WriteLine("  </head>")
        sw.WriteLine("  <body>")
        sw.WriteLine("    <div class=""body"">")
        ' Title and creator were escaped when read, so they go straight into the markup.
        sw.WriteLine("      <h1>" & iTitle & "</h1>")
        sw.WriteLine("      <h3>" & iCreat & "</h3>")
        sw.WriteLine("    </div>")
        sw.WriteLine("    <b>Published:</b> " & iOriDa & "<br />")
        sw.WriteLine("    <b>Type(s):</b> ")
        ' Subjects are printed joined by ", ": every one except the last carries a trailing comma,
        ' and the last is written alone. Example: subjects at indexes 2 and 3 give "A, " then "B".
        ' With no subjects, the never-assigned subje(1) is written, which gives an empty line.
        For chptk = 2 To UBound(subje) - 1
            sw.WriteLine(subje(chptk) & ", ")
        Next
        sw.WriteLine(subje(UBound(subje)))
        sw.WriteLine("<br />")
        sw.WriteLine("    <b>Source:</b> " & iConta)
        sw.WriteLine("  </body>")
        sw.WriteLine("</html>")
        sw.Close()
        sw = Nothing

        'ナビファイル作成
        Form1.Label3.Text = "ナビファイルを作成しています。"
        System.Windows.Forms.Application.DoEvents()
        fpath = miblcksP & "nav.xhtml"
        sw = New System.IO.StreamWriter(fpath, False, System.Text.Encoding.GetEncoding("utf-8"))
        sw.WriteLine("<?xml version=""1.0"" encoding=""utf-8""?>")
        sw.WriteLine("<!DOCTYPE html>")
        sw.WriteLine("<html xmlns=""http://www.w3.org/1999/xhtml""")
        sw.WriteLine(" xmlns:epub=""http://www.idpf.org/2007/ops""")
        sw.WriteLine(" xml:lang=""ja"">")
        sw.WriteLine("  <head>")
        sw.WriteLine("    <meta name=""generator"" content=""HTML Tidy for FreeBSD (vers 25 March 2009), see www.w3.org"" />")
        ' The heading and the first entry's label come from tagdata, which getAllTags filled from
        ' the manuscript path before any file was written.
        sw.WriteLine("    <title>" & tagdata.pubMword & "</title>")
        sw.WriteLine("    <link rel=""stylesheet"" href=""css/prilefen.css"" type=""text/css"" />")
        sw.WriteLine("  </head>")
        sw.WriteLine("  <body>")
        sw.WriteLine("    <nav epub:type=""toc"">")
        sw.WriteLine("       <h1>" & tagdata.pubMword & "</h1>")
        sw.WriteLine("       <ol>")
        sw.WriteLine("        <li><a href=""title.xhtml"">" & tagdata.pubTword & "</a></li>")
        '章数
        For chptk = 1 To UBound(chpt) - 1
            ' Indexes 1 to UBound-1 are exactly the stored chapters, each linking to the chaptN
            ' span written in main.xhtml; the top slot is the empty spare.
            sw.WriteLine("<li><a href=""main.xhtml#chapt" & chptk.ToString() & """>" & chpt(chptk) & "</a></li>")
        Next
        sw.WriteLine("       </ol>")
        sw.WriteLine("    </nav>")
        sw.WriteLine("  </body>")
        sw.WriteLine("</html>")
        sw.Close()
        sw = Nothing


        'toc.ncxファイル作成
        Form1.Label3.Text = "目次ファイルを作成しています。"
        System.Windows.Forms.Application.DoEvents()
        fpath = miblcksP & "toc.ncx"
        sw = New System.IO.StreamWriter(fpath, False, System.Text.Encoding.GetEncoding("utf-8"))
        sw.WriteLine("<?xml version=""1.0"" encoding=""utf-8"" standalone=""no""?>")
        sw.WriteLine("<ncx xmlns=""http://www.daisy.org/z3986/2005/ncx/"" version=""2005-1"">")
        sw.WriteLine("<head>")
        ' The identifier joins creator, publisher, title and the current time text with colons
        ' removed, so a time part 10:20:30 becomes 102030. The same iuid is reused as
        ' dc:identifier, which is why the package file is written after this one.
        iuid = iCreat & iPubli & iTitle & CStr(Now).Replace(":", "")
        sw.WriteLine("<meta name=""dtb:uid"" content=""" & iuid & """ />")
        sw.WriteLine("<meta name=""dtb:depth"" content=""2"" />")
        sw.WriteLine("<meta name=""dtb:totalPageCount"" content=""0"" />")
        sw.WriteLine("<meta name=""dtb:maxPageNumber"" content=""0"" />")
        sw.WriteLine("</head>")
        sw.WriteLine("<docTitle>")
        sw.WriteLine("<text>" & iTitle & "</text>")
        sw.WriteLine("</docTitle>")
        sw.WriteLine("<navMap>")
        '章
        For chptk = 1 To UBound(chpt) - 1
            ' playOrder reuses the chapter index, so navigation points run 1, 2, 3 in manuscript
            ' order; unlike nav.xhtml, no title page entry is listed.
            sw.WriteLine("<navPoint id=""chapt" & chptk.ToString() & """ playOrder=""" & chptk.ToString() & """>")
            sw.WriteLine("<navLabel><text>" & chpt(chptk) & "</text></navLabel>")
            sw.WriteLine("<content src=""main.xhtml#chapt" & chptk.ToString() & """ />")
            sw.WriteLine("</navPoint>")
        Next
        sw.WriteLine("</navMap>")
        sw.WriteLine("</ncx>")
        sw.Close()
        sw = Nothing

        '表紙ファイル作成
        Form1.Label3.Text = "カバーファイルを作成しています。"
        System.Windows.Forms.Application.DoEvents()
        fpath = miblcksP & "titlepage.xhtml"
        sw = New System.IO.StreamWriter(fpath, False, System.Text.Encoding.GetEncoding("utf-8"))
        sw.WriteLine("<?xml version=""1.0"" encoding=""utf-8"" standalone=""no""?>")
        sw.WriteLine("<!DOCTYPE html>")
        sw.WriteLine("<html xmlns=""http://www.w3.org/1999/xhtml"" xml:lang=""en"">")
        sw.WriteLine("<head>")
        sw.WriteLine("<title>" & iTitle & "</title>")
        sw.WriteLine("<style type=""text/css"">")
        sw.WriteLine("@page {padding: 0pt; margin:0pt}")
        sw.WriteLine("body { text-align: center; padding:0pt; margin: 0pt; }")
        sw.WriteLine("div { margin: 0pt; padding: 0pt; height:100%;}")
        sw.WriteLine("img.sgc {height: 100%}")
        sw.WriteLine("</style>")
        sw.WriteLine("</head>")
        sw.WriteLine("<body>")
        sw.WriteLine("<div>")
        ' iCover is the bare file name copied into images; with no ###COVER### line it is empty
        ' and the src is just images/.
        sw.WriteLine("<img class=""sgc"" src=""images/" & iCover & """ />")
        sw.WriteLine("</div>")
        sw.WriteLine("</body>")
        sw.WriteLine("</html>")
        sw.Close()
        sw = Nothing

        'オプションファイル作成
        Form1.Label3.Text = "オプションファイルを作成しています。"
        System.Windows.Forms.Application.DoEvents()
        fpath = miblcksP & "bravotec.opf"
        sw = New System.IO.StreamWriter(fpath, False, System.Text.Encoding.GetEncoding("utf-8"))
        sw.WriteLine("<?xml version=""1.0"" encoding=""UTF-8"" ?>")
        sw.WriteLine("<package version=""3.0"" unique-identifier=""BookID"" xmlns=""http://www.idpf.org/2007/opf"">")
        sw.WriteLine("  <metadata xmlns:dc=""http://purl.org/dc/elements/1.1/"" xmlns:opf=""http://www.idpf.org/2007/opf"">")
        sw.WriteLine("    <dc:title>" & iTitle & "</dc:title>")
        sw.WriteLine("    <dc:language>ja</dc:language>")
        sw.WriteLine("    <dc:creator>" & iCreat & "</dc:creator>")
        sw.WriteLine("    <dc:publisher>" & iPubli & "</dc:publisher>")
        sw.WriteLine("    <dc:description>" & iDescr & "</dc:description>")
        sw.WriteLine("    <dc:identifier id=""BookID"">" & iuid & "</dc:identifier>")
        sw.WriteLine("    <dc:date>" & iOriDa & "</dc:date>")
        sw.WriteLine("    <meta property=""dcterms:modified"">" & iOPSDa & "</meta>")
        'subject
        For chptk = 2 To UBound(subje)
            sw.WriteLine("<dc:subject>" & subje(chptk) & "</dc:subject>")
        Next
        sw.WriteLine("    <meta content=""" & iCover & """ name=""cover"" />")
        sw.WriteLine("  </metadata>")
        sw.WriteLine("  <manifest>")
        sw.WriteLine("    <item id=""nav""")
        sw.WriteLine("      href=""nav.xhtml""")
        sw.WriteLine("      properties=""nav""")
        sw.WriteLine("      media-type=""application/xhtml+xml"" />")
        sw.WriteLine("    <item id=""ncx""")
        sw.WriteLine("      href=""toc.ncx""")
        sw.WriteLine("      media-type=""application/x-dtbncx+xml"" />")
        sw.WriteLine("    <item id=""coverpage""")
        sw.WriteLine("      href=""titlepage.xhtml""")
        sw.WriteLine("      media-type=""application/xhtml+xml"" />")
        sw.WriteLine("    <item id=""titlepage""")
        sw.WriteLine("      href=""title.xhtml""")
        sw.WriteLine("      media-type=""application/xhtml+xml"" />")
        sw.WriteLine("    <item id=""main""")
        sw.WriteLine("      href=""main.xhtml""")
        sw.WriteLine("      media-type=""application/xhtml+xml"" />")
        sw.WriteLine("    <item id=""prilefen.css""")
        sw.WriteLine("      href=""css/prilefen.css""")
        sw.WriteLine("      media-type=""text/css"" />")
        ' The cover's manifest id is its file name, the same value given as the cover meta content
        ' above, which ties the two together.
        sw.WriteLine("    <item id=""" & iCover & """")
        sw.WriteLine("      href=""images/" & iCover & """")
        sw.WriteLine("      properties=""cover-image""")
        'media-type判定
        itmp = Inners.GetFileExt(iCover)
        ' The extension from GetFileExt is compared against upper-case, dot-prefixed forms;
        ' anything not listed leaves the media-type attribute empty.
        Select Case itmp
            Case ".JPG", ".JPEG"
                istrg = "image/jpeg"
            Case ".PNG"
                istrg = "image/png"
            Case ".GIF"
                istrg = "image/gif"
            Case ".SVG"
                istrg = "image/svg+xml"
            Case Else
                istrg = ""
        End Select
        sw.WriteLine("      media-type=""" & istrg & """ />")
        'その他の画像、図

        For chptk = 1 To UBound(imglnk) - 1
            'add item 　by media-type
            itmp = Inners.GetFileExt(imglnk(chptk))
            Select Case itmp
                Case ".JPG", ".JPEG"
                    istrg = "image/jpeg"
                Case ".PNG"
                    istrg = "image/png"
                Case ".GIF"
                    istrg = "image/gif"
                Case ".SVG"
                    istrg = "image/svg+xml"
                Case Else
                    istrg = ""
            End Select
            ' Each recorded inline image becomes one manifest item whose id and href use its file
            ' name; a name used by several image tags is listed once per use.
            sw.WriteLine("    <item id=""" & imglnk(chptk) & """")
            sw.WriteLine("      href=""images/" & imglnk(chptk) & """")
            sw.WriteLine("      media-type=""" & istrg & """ />")
        Next


        sw.WriteLine("  </manifest>")
        ' Reading order is cover page, table of contents, title page, then the body.
        sw.WriteLine("  <spine toc=""ncx"">")
        sw.WriteLine("    <itemref idref=""coverpage"" linear=""yes"" />")
        sw.WriteLine("    <itemref idref=""nav"" linear=""yes"" />")
        sw.WriteLine("    <itemref idref=""titlepage"" linear=""yes"" />")
        sw.WriteLine("    <itemref idref=""main"" linear=""yes"" />")
        sw.WriteLine("  </spine>")
        sw.WriteLine("  <guide>")
        sw.WriteLine("    <reference type=""title-page"" title=""Title Page"" href=""title.xhtml"" />")
        sw.WriteLine("    <reference type=""text"" title=""Main"" href=""main.xhtml"" />")
        sw.WriteLine("    <reference type=""cover"" title=""Cover"" href=""titlepage.xhtml"" />")
        sw.WriteLine("    <reference type=""toc"" title=""Contents"" href=""nav.xhtml"" />")
        sw.WriteLine("  </guide>")
        sw.WriteLine("</package>")
        sw.Close()
        sw = Nothing


        'css作成
        Form1.Label3.Text = "書式ファイルを作成しています。"
        System.Windows.Forms.Application.DoEvents()
        fpath = csspath & "prilefen.css"
        sw = New System.IO.StreamWriter(fpath, False, System.Text.Encoding.GetEncoding("utf-8"))
        ' The class names here match what the main loop writes: left, right, full and himg for
        ' images. strong.sesame and strong.filled style emphasis marks on <strong> elements that
        ' carry those classes.
        sw.WriteLine("body {")
        sw.WriteLine("  line-height: 170%;")
        sw.WriteLine("}")
        sw.WriteLine("strong.sesame {")
        sw.WriteLine("  text-emphasis-style: sesame;")
        sw.WriteLine("  -epub-text-emphasis-style: sesame;")
        sw.WriteLine("  -webkit-text-emphasis-style: sesame;")
        sw.WriteLine("}")
        sw.WriteLine("strong.filled {")
        sw.WriteLine("  text-emphasis-style: filled;")
        sw.WriteLine("  -epub-text-emphasis-style: filled;")
        sw.WriteLine("  -webkit-text-emphasis-style: filled;")
        sw.WriteLine("}")

        sw.WriteLine("img.left {")
        sw.WriteLine("  float: left;")
        sw.WriteLine("  margin: 0 15px 0 0;")
        sw.WriteLine("  padding: 0;")
        sw.WriteLine("  border: 0;")
        sw.WriteLine("  width: 50%;")
        sw.WriteLine("}")
        sw.WriteLine("img.right {")
        sw.WriteLine("  float: right;")
        sw.WriteLine("  margin: 0 0 0 15px;")
        sw.WriteLine("  padding: 0;")
        sw.WriteLine("  border: 0;")
        sw.WriteLine("  width: 50%;")
        sw.WriteLine("}")
        sw.WriteLine("img.full {")
        sw.WriteLine("  clear: both;")
        sw.WriteLine("  margin: 0 0 0 0;")
        sw.WriteLine("  padding: 0;")
        sw.WriteLine("  border: 0;")
        sw.WriteLine("  width: 100%;")
        sw.WriteLine("}")
        sw.WriteLine("img.himg {")
        sw.WriteLine("  height: 100%;")
        sw.WriteLine("}")
        sw.WriteLine("div.himg {")
        sw.WriteLine("  margin: 0pt;")
        sw.WriteLine("  padding: 0pt;")
        sw.WriteLine("  height:100%;")
        sw.WriteLine("  page-break-before: always;")
        sw.WriteLine("}")

        sw.Close()
        sw = Nothing


        'Epub zip作成
        Form1.Label3.Text = "EPUBファイルを作成しています。"
        System.Windows.Forms.Application.DoEvents()
        ' mimetype is added first, at the archive root, with compression off, because the EPUB
        ' container format expects it as the first, stored entry. Compression is raised only
        ' afterwards, so every later entry is compressed.
        Using zip1 As Ionic.Zip.ZipFile = New Ionic.Zip.ZipFile()
            epubpath = Form1.TextBox2.Text
            ' Entry names are encoded as Shift_JIS only when the default encoding cannot represent
            ' them.
            zip1.AlternateEncoding = System.Text.Encoding.GetEncoding("shift_jis")
            zip1.AlternateEncodingUsage = Ionic.Zip.ZipOption.AsNecessary
            zip1.CompressionLevel = Ionic.Zlib.CompressionLevel.None
            zip1.EmitTimesInWindowsFormatWhenSaving = False
            fpath = workP & "mimetype"
            '書庫に加え方に注意かな
            'カレント有りで指定すると中身のフォルダは同じでそれをまとめる設定
            zip1.AddFile(fpath, "")
            zip1.CompressionLevel = Ionic.Zlib.CompressionLevel.BestCompression
            stwpath = workP & "PRILEFEN"
            ' The archive folder names must match the path in container.xml
            ' (PRILEFEN/bravotec.opf). Renaming the work subfolder or the package file means
            ' changing both places.
            zip1.AddDirectory(stwpath, "PRILEFEN")
            stwpath = workP & "META-INF"
            zip1.AddDirectory(stwpath, "META-INF")
            ' If saving throws, the work folder is left behind like any other failure after it was
            ' built.
            zip1.Save(epubpath)
        End Using
        ' The work folder is removed only after the archive has been saved.
        If System.IO.Directory.Exists(workP) = True Then
            Inners.DeleteDirectory(workP)
        End If
        Form1.Label3.Text = "作成が完了しました。"
        System.Windows.Forms.Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Resolves name under baseDir and throws IOException when the result falls outside it, so a
    ''' name containing ..\ cannot copy from or to another folder. Example: baseDir C:\src\ and name
    ''' a.png give C:\src\a.png; ..\a.png resolves to C:\a.png, which does not start with C:\src\,
    ''' so the copy is refused. Callers must pass baseDir ending in a separator because it is joined
    ''' by plain concatenation.
    ''' </summary>
    Private Function CombineInside(ByVal baseDir As String, ByVal name As String) As String
        Dim root As String = System.IO.Path.GetFullPath(baseDir)
        ' The separator is appended so a sibling folder such as C:\src2 cannot pass the prefix
        ' test against C:\src; the test ignores case, as Windows paths do.
        If Not root.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString()) Then
            root = root & System.IO.Path.DirectorySeparatorChar
        End If
        Dim full As String = System.IO.Path.GetFullPath(baseDir & name)
        If Not full.StartsWith(root, System.StringComparison.OrdinalIgnoreCase) Then
            Throw New System.IO.IOException("画像ファイル名が正しくありません: " & name)
        End If
        Return full
    End Function
End Module
