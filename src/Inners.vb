''' <summary>
''' Stateless helpers that the converters call: path and string utilities, an image-size probe that
''' falls back to 0×0 when a file cannot be decoded, and regex rewrites that turn manuscript marks
''' into HTML ruby and strong elements.
''' </summary>
Module Inners

    '起動パスを取得する（末尾は\）
    Public Function GetMyPath() As String
        Dim sPath As String = System.Windows.Forms.Application.StartupPath
        ' Strings.Right returns the whole string when it is shorter than n, so an empty path ends
        ' up as a lone backslash.
        If sRight(sPath, 1) <> "\" Then
            sPath = sPath & "\"
        End If
        Return sPath
    End Function

    '左からn文字（短いときは全体）
    Public Function sLeft(ByVal s As String, ByVal n As Integer) As String
        Return Strings.Left(s, n)
    End Function

    '右からn文字（短いときは全体）
    Public Function sRight(ByVal s As String, ByVal n As Integer) As String
        Return Strings.Right(s, n)
    End Function

    'フォルダを中身ごと削除する
    Public Sub DeleteDirectory(ByVal path As String)
        System.IO.Directory.Delete(path, True)
    End Sub

    '拡張子（ドット付き、大文字）
    Public Function GetFileExt(ByVal name As String) As String
        ' GetExtension keeps the dot, so 挿絵.jpg gives .JPG.
        Return UCase(System.IO.Path.GetExtension(name))
    End Function

    '画像のピクセルサイズ　画像でないファイルは0×0
    Public Sub GetImageSize(ByRef width As Integer, ByRef height As Integer, ByVal path As String)
        width = 0
        height = 0
        ' Image.FromFile does not follow MONO_IOMAP, so the file is opened as a stream.
        Using fs As New System.IO.FileStream(path, System.IO.FileMode.Open, System.IO.FileAccess.Read)
            Try
                Using img As System.Drawing.Image = System.Drawing.Image.FromStream(fs)
                    width = img.Width
                    height = img.Height
                End Using
            Catch ex As ArgumentException
            End Try
        End Using
    End Sub

    'ルビ　●親文字≪よみ≫ → <ruby>親文字<rt>よみ</rt></ruby>
    Public Function DoRuby(ByVal line As String) As String
        ' The base text may not contain ●, ≪ or ≫, and the reading may not contain ≪ or ≫. So an
        ' unclosed reading, or ≪≪ emphasis with no ●, stays as written.
        Return System.Text.RegularExpressions.Regex.Replace(line, "●([^●≪≫]+)≪([^≪≫]+)≫", "<ruby>$1<rt>$2</rt></ruby>")
    End Function

    '傍点　≪≪文字≫≫ → sesame、《《文字》》 → filled
    Public Function DoStrong(ByVal line As String) As String
        ' The lazy match closes each span at the nearest ≫≫, so two marked words on one line
        ' become two elements instead of one.
        line = System.Text.RegularExpressions.Regex.Replace(line, "≪≪(.+?)≫≫", "<strong class=""sesame"">$1</strong>")
        Return System.Text.RegularExpressions.Regex.Replace(line, "《《(.+?)》》", "<strong class=""filled"">$1</strong>")
    End Function
End Module
