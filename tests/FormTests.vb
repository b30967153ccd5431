' 既定のインスタンス Form1 のボタンから、プログラムと同じ道筋で変換する
Public Class FormTests

    ''' <summary>
    ''' This is the Label3 text expected when a manuscript is refused; the tests that expect it also
    ''' check that no epub file was written.
    ''' </summary>
    Private Const Refused As String = "入力ファイルが正しくありません。"

    Private Shared Function NewFolder() As String
        ' A GUID in N format (32 hex digits, no hyphens) gives each test its own folder, so no two
        ' tests share a manuscript or output file.
        Dim d As String = Path.Combine(Path.GetTempPath(), "ariel" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(d)
        Return d
    End Function

    Private Shared Sub Picture(ByVal file As String, ByVal w As Integer, ByVal h As Integer)
        Using bmp As New Bitmap(w, h)
            ' The format follows the extension so that .jpg entries really are JPEG; the opf
            ' assertions check image/jpeg and image/png separately.
            If file.EndsWith(".jpg") Then
                bmp.Save(file, Imaging.ImageFormat.Jpeg)
            Else
                bmp.Save(file, Imaging.ImageFormat.Png)
            End If
        End Using
    End Sub

    ' 原稿を書き、ボタンを押して Label3 を返す
    Private Shared Function Convert(ByVal book As String, ByVal text As String, ByVal button As Integer, ByVal epub As String) As String
        System.IO.File.WriteAllText(book, text)
        ' This is the VB default instance, so every call reuses one form and overwrites its text
        ' boxes. Show is needed because PerformClick raises Click only for a button that can be
        ' selected, which means visible and enabled.
        Dim f As Global.Ariel.Form1 = Global.Ariel.My.MyProject.Forms.Form1
        f.Show()
        f.TextBox1.Text = book
        f.TextBox2.Text = epub
        ' PerformClick runs the handler synchronously, so Label3 already holds the result when it
        ' is read below; a number outside 1–4 clicks nothing.
        Select Case button
            Case 1 : f.Button1.PerformClick()
            Case 2 : f.Button2.PerformClick()
            Case 3 : f.Button3.PerformClick()
            Case 4 : f.Button4.PerformClick()
        End Select
        Return f.Label3.Text
    End Function

    Private Shared Function Entry(ByVal epub As String, ByVal name As String) As String
        ' Entry names are decoded as Shift_JIS, which is how Japanese names such as 挿絵.jpg are
        ' looked up. Entry contents are read as UTF-8, and a missing entry returns Nothing so that
        ' Assert.Null can test for it.
        Using zip As Ionic.Zip.ZipFile = Ionic.Zip.ZipFile.Read(epub, New Ionic.Zip.ReadOptions With {.Encoding = System.Text.Encoding.GetEncoding("shift_jis")})
            If Not zip.ContainsEntry(name) Then Return Nothing
            Using sr As New StreamReader(zip(name).OpenReader(), System.Text.Encoding.UTF8)
                Return sr.ReadToEnd()
            End Using
        End Using
    End Function

    <Fact>
    Public Sub StartKeepsTheMainWindowOpen()
        Dim exe As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Ariel.exe")
        ' This runs the built program under mono without the shell. The test passes only if it is
        ' still running after 8 seconds, and the Finally block kills it so no process is left
        ' behind.
        Dim p As Process = Process.Start(New ProcessStartInfo("mono", """" & exe & """") With {.UseShellExecute = False})
        Try
            Assert.False(p.WaitForExit(8000), "the program ended with code " & If(p.HasExited, p.ExitCode.ToString(), ""))
        Finally
            If Not p.HasExited Then p.Kill()
        End Try
    End Sub

    <Fact>
    Public Sub Button1MakesHorizontalBook()
        Dim d As String = NewFolder()
        Picture(Path.Combine(d, "cover.png"), 60, 80)
        Picture(Path.Combine(d, "挿絵.jpg"), 30, 20)
        Dim epub As String = Path.Combine(d, "out.epub")
        Dim label As String = Convert(Path.Combine(d, "book.txt"), String.Join(vbLf,
            "###ARIEL###", "###TITLE###試しの本", "###CREAT###A&B<C>", "###SUBJE###小説", "###SUBJE###短編", "###COVER###cover.png",
            "###MWORD###もくじ", "###TWORD###表紙へ", "###CHAPT###第一章", "本文", "###IMGWF###挿絵.jpg",
            "###CHAPT###第二章", "本文二"), 1, epub)
        Assert.Equal("作成が完了しました。", label)

        Dim b As Byte() = System.IO.File.ReadAllBytes(epub)
        ' In a ZIP local file header, bytes 8–9 hold the compression method. Both bytes are
        ' non-negative, so a sum of 0 means the first entry is stored uncompressed, as EPUB
        ' requires.
        Assert.Equal(0, b(8) + b(9))
        ' The first entry's name starts at header offset 30. "mimetype" (8 characters) followed by
        ' its content "application/epub+zip" (20 characters) accounts for the 28 bytes read.
        Assert.Equal("mimetypeapplication/epub+zip", System.Text.Encoding.ASCII.GetString(b, 30, 28))
        ' The horizontal book names its package bravotec.opf, while the vertical and fixed-layout
        ' books use mcyof.opf.
        Assert.Contains("full-path=""PRILEFEN/bravotec.opf""", Entry(epub, "META-INF/container.xml"))
        Dim main As String = Entry(epub, "PRILEFEN/main.xhtml")
        ' The [\s\S]* part spans newlines, so this checks that the chapter anchors chapt1 and
        ' chapt2 appear in manuscript order, each followed by its heading.
        Assert.Matches("<span id=""chapt1""></span>\s+<h3>第一章</h3>[\s\S]*<span id=""chapt2""></span>\s+<h3>第二章</h3>", main)
        Dim nav As String = Entry(epub, "PRILEFEN/nav.xhtml")
        Assert.Contains("<h1>もくじ</h1>", nav)
        Assert.Contains("<a href=""title.xhtml"">表紙へ</a>", nav)
        Assert.Contains("<a href=""main.xhtml#chapt2"">第二章</a>", nav)
        Assert.Contains("<content src=""main.xhtml#chapt2"" />", Entry(epub, "PRILEFEN/toc.ncx"))
        Assert.NotNull(Entry(epub, "PRILEFEN/images/cover.png"))
        Assert.NotNull(Entry(epub, "PRILEFEN/images/挿絵.jpg"))
        Dim opf As String = Entry(epub, "PRILEFEN/bravotec.opf")
        ' Parse throws on malformed XML, so the call itself is the assertion. It matters here
        ' because the creator "A&B<C>" must come out escaped.
        System.Xml.Linq.XDocument.Parse(opf)
        Assert.Contains("<dc:creator>A&amp;B&lt;C&gt;</dc:creator>", opf)
        System.Xml.Linq.XDocument.Parse(Entry(epub, "PRILEFEN/title.xhtml"))
        System.Xml.Linq.XDocument.Parse(Entry(epub, "PRILEFEN/toc.ncx"))
        Assert.Matches("href=""images/cover.png""\s+properties=""cover-image""\s+media-type=""image/png""", opf)
        Assert.Matches("href=""images/挿絵.jpg""\s+media-type=""image/jpeg""", opf)
        Assert.Contains("<dc:subject>小説</dc:subject>", opf)
        Assert.Contains("<dc:subject>短編</dc:subject>", opf)
    End Sub

    <Fact>
    Public Sub Button1MarksRubyAndEmphasis()
        Dim d As String = NewFolder()
        Dim epub As String = Path.Combine(d, "out.epub")
        ' A single line mixes ruby, sesame emphasis and filled emphasis to show that all three
        ' conversions apply to the same body line.
        Convert(Path.Combine(d, "book.txt"), "###ARIEL###" & vbLf & "これは●漢字≪かんじ≫と≪≪強調≫≫と《《塗り》》です。", 1, epub)
        Assert.Contains("これは<ruby>漢字<rt>かんじ</rt></ruby>と<strong class=""sesame"">強調</strong>と<strong class=""filled"">塗り</strong>です。",
                        Entry(epub, "PRILEFEN/main.xhtml"))
    End Sub

    <Fact>
    Public Sub Button2MakesVerticalBook()
        Dim d As String = NewFolder()
        Dim epub As String = Path.Combine(d, "out.epub")
        Picture(Path.Combine(d, "挿絵.png"), 10, 10)
        Dim label As String = Convert(Path.Combine(d, "book.txt"), String.Join(vbLf,
            "###ARIEL###", "###TITLE###上&下", "###CHAPT###一", "本文", "###IMGLE###挿絵.png"), 2, epub)
        Assert.Equal("作成が完了しました。", label)
        Assert.Contains("full-path=""PRILEFEN/mcyof.opf""", Entry(epub, "META-INF/container.xml"))
        Dim opf As String = Entry(epub, "PRILEFEN/mcyof.opf")
        System.Xml.Linq.XDocument.Parse(opf)
        Assert.Contains("<dc:title>上&amp;下</dc:title>", opf)
        Assert.Contains("<spine toc=""ncx"" page-progression-direction=""rtl"">", opf)
        Assert.NotNull(Entry(epub, "PRILEFEN/images/挿絵.png"))
        Assert.Contains("writing-mode: vertical-rl;", Entry(epub, "PRILEFEN/css/prilefen.css"))
    End Sub

    <Fact>
    Public Sub Button2ReleasesTheFilesWhenAnImageIsMissing()
        Dim d As String = NewFolder()
        Dim book As String = Path.Combine(d, "book.txt")
        Dim epub As String = Path.Combine(d, "out.epub")
        ' The second conversion reuses the same manuscript and epub paths. It can only succeed if
        ' the run that failed on the missing image left those files open for writing again.
        Assert.ThrowsAny(Of IOException)(Function() Convert(book, "###ARIEL###" & vbLf & "###IMGLE###ない.png", 2, epub))
        Assert.Equal("作成が完了しました。", Convert(book, "###ARIEL###" & vbLf & "本文", 2, epub))
    End Sub

    <Fact>
    Public Sub Button2RefusesImageOutsideTheFolder()
        Dim d As String = NewFolder()
        Picture(Path.Combine(d, "x.png"), 10, 10)
        Dim bookDir As String = Path.Combine(d, "book")
        Directory.CreateDirectory(bookDir)
        Dim epub As String = Path.Combine(d, "out.epub")
        ' The manuscript sits in a subfolder, so ..\x.png points to a real image outside it.
        ' Conversion must still be refused, and no epub may be produced.
        Assert.Equal(Refused, Convert(Path.Combine(bookDir, "book.txt"), "###ARIEL###" & vbLf & "###IMGLE###..\x.png", 2, epub))
        Assert.False(System.IO.File.Exists(epub))
    End Sub

    ' 表紙と、名前順にページになる絵（最後は画像でないファイル）
    Private Shared Function PictureBook(ByVal button As Integer, ByRef label As String) As String
        Dim d As String = NewFolder()
        Dim bookDir As String = Path.Combine(d, "book")
        Directory.CreateDirectory(bookDir)
        Picture(Path.Combine(bookDir, "cover.png"), 200, 300)
        Picture(Path.Combine(bookDir, "b.png"), 40, 50)
        Picture(Path.Combine(bookDir, "a.png"), 70, 30)
        System.IO.File.WriteAllText(Path.Combine(bookDir, "c.txt"), "not a picture")
        Dim epub As String = Path.Combine(d, "out.epub")
        ' The epub path is the return value, and the label comes back through the ByRef argument,
        ' so each caller gets both from one conversion.
        label = Convert(Path.Combine(bookDir, "book.txt"), String.Join(vbLf,
            "###ARIEL###", "###TITLE###絵&本", "###COVER###cover.png", "###MWORD###もくじ", "###PWORD###ページ"), button, epub)
        Return epub
    End Function

    Private Shared Sub AssertPages(ByVal epub As String)
        ' Each page's viewport uses its own image's pixel size: a.png is 70×30 and b.png is 40×50.
        Assert.Contains("content=""width=70, height=30""", Entry(epub, "PRILEFEN/page0001.xhtml"))
        Assert.Contains("src=""images/page0001.png""", Entry(epub, "PRILEFEN/page0001.xhtml"))
        Assert.Contains("content=""width=40, height=50""", Entry(epub, "PRILEFEN/page0002.xhtml"))
        ' c.txt is not an image, so it still becomes a page, with the 0×0 size that GetImageSize
        ' falls back to.
        Assert.Contains("content=""width=0, height=0""", Entry(epub, "PRILEFEN/page0003.xhtml"))
        ' Only three pages are expected, so cover.png and book.txt do not become numbered pages.
        Assert.Null(Entry(epub, "PRILEFEN/page0004.xhtml"))
        Assert.Contains("content=""width=200, height=300""", Entry(epub, "PRILEFEN/titlepage.xhtml"))
        Assert.NotNull(Entry(epub, "PRILEFEN/images/cover.png"))
        ' The nav link text pads the page number to four digits (ページ0003), while the page title
        ' below uses the plain number (ページ2).
        Assert.Contains("<a href=""page0003.xhtml"">ページ0003</a>", Entry(epub, "PRILEFEN/nav.xhtml"))
        Assert.Contains("<title>絵&amp;本 ページ2</title>", Entry(epub, "PRILEFEN/page0002.xhtml"))
        Dim opf As String = Entry(epub, "PRILEFEN/mcyof.opf")
        System.Xml.Linq.XDocument.Parse(opf)
        Assert.Contains("<dc:title>絵&amp;本</dc:title>", opf)
    End Sub

    <Fact>
    Public Sub Button3MakesFixedLayoutLeftToRight()
        Dim label As String = Nothing
        Dim epub As String = PictureBook(3, label)
        Assert.Equal("作成が完了しました。", label)
        AssertPages(epub)
        Dim opf As String = Entry(epub, "PRILEFEN/mcyof.opf")
        ' A left-to-right spine carries no direction attribute, whereas the right-to-left variant
        ' below adds page-progression-direction="rtl".
        Assert.Contains("<spine>", opf)
        Assert.DoesNotContain("page-progression-direction", opf)
    End Sub

    <Fact>
    Public Sub Button4MakesFixedLayoutRightToLeft()
        Dim label As String = Nothing
        Dim epub As String = PictureBook(4, label)
        Assert.Equal("作成が完了しました。", label)
        AssertPages(epub)
        Assert.Contains("<spine page-progression-direction=""rtl"">", Entry(epub, "PRILEFEN/mcyof.opf"))
    End Sub

    <Fact>
    Public Sub EveryButtonRefusesAManuscriptWithoutTheMark()
        For button As Integer = 1 To 4
            Dim d As String = NewFolder()
            Dim epub As String = Path.Combine(d, "out.epub")
            ' ###ARIEL### appears here, but only on the second line, and every button refuses it;
            ' the mark must therefore be on the first line.
            Assert.Equal(Refused, Convert(Path.Combine(d, "book.txt"), "###TITLE###印なし" & vbLf & "###ARIEL###", button, epub))
            Assert.False(System.IO.File.Exists(epub))
        Next
    End Sub

    <Fact>
    Public Sub TagsTakeTheLastLineAndStartEmptyForEachBook()
        Dim d As String = NewFolder()
        Dim first As String = Path.Combine(d, "first.txt")
        ' MWORD appears twice, and the assertion below expects 後, so the later line overwrites the
        ' earlier one.
        System.IO.File.WriteAllText(first, String.Join(vbLf, "###ARIEL###", "###MWORD###前", "###MWORD###後", "###TWORD###表紙", "###PWORD###頁"))
        Global.Ariel.tagdata.getAllTags(first)
        Assert.Equal("後", Global.Ariel.tagdata.pubMword)
        Assert.Equal("表紙", Global.Ariel.tagdata.pubTword)
        Assert.Equal("頁", Global.Ariel.tagdata.pubPword)
        Dim second As String = Path.Combine(d, "second.txt")
        System.IO.File.WriteAllText(second, "###ARIEL###")
        Global.Ariel.tagdata.getAllTags(second)
        ' The second manuscript has no tags. Empty fields afterwards show that values from the
        ' first book do not carry over.
        Assert.Equal("", Global.Ariel.tagdata.pubMword & Global.Ariel.tagdata.pubTword & Global.Ariel.tagdata.pubPword)
    End Sub
End Class
