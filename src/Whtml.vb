''' <summary>
''' Builds the HTML result page and its stylesheet. WriteHTML reads the header text from DataDir,
''' builds the body from the parallel arrays YuanWen, Pingze and DuoYin plus the DivDanZI and
''' DivDanJu fragments, picks a fresh random path under Documents\html\temp and writes the header
''' and then the body there, so those values must be filled first. WriteCSS writes
''' Documents\html\mystyle.css from DefaultFontSize, and the ribbon's font buttons rerun it.
''' </summary>
Module Whtml
    Public Header As String
    Public Footer As String

    Public Sub GetHeader()
        Dim HeaderFile = DataDir & "html/myheader.txt"
        Header = ReadFile(HeaderFile)
    End Sub

    Public Function ReadFile(filePath As String) As String
        ' A missing file gives an empty string, so WriteHTML still writes a page, just with an
        ' empty header.
        If IO.File.Exists(filePath) Then
            Using reader As New IO.StreamReader(filePath)
                Return reader.ReadToEnd()
            End Using
        Else
            Return String.Empty  ' 文件不存在则返回空字符串
        End If
    End Function

    Public Sub GetBodyText()
        Dim a As String = ""
        BodyText = "<body>" & Chr(13)
        ' The index of YuanWen also selects Pingze and DuoYin, so both must be at least as long;
        ' an element equal to Chr(13) becomes a line break, and a zero-length array leaves only
        ' the body wrapper and the rule.
        For i = 0 To UBound(YuanWen)
            If YuanWen(i) = Chr(13) Then
                a &= Chr(13) & "<br />" & Chr(13)
            Else
                a &= "<a Class='zi " & Pingze(i)
                If DuoYin(i) > 1 Then a &= " 多"
                ' Each character becomes a link whose href is the character itself, with &, < and '
                ' written as entities. Its class holds the tone mark, plus 多 when DuoYin is above 1.
                Dim zi As String = Replace(Replace(Replace(YuanWen(i), "&", "&amp;"), "<", "&lt;"), "'", "&#39;")
                ' With Pingze(i) as X and DuoYin(i) as 2, the class attribute reads zi X 多 单字.
                a &= " 单字' href='" & zi & "'>" & zi & "</a>"
            End If
        Next
        BodyText &= a
        BodyText &= "<br /><hr />" & Chr(13)

        ' Each section is written only when its fragment is non-empty.
        If DivDanZI <> "" Then
            BodyText &= "<div class='单字'>" & Chr(13)
            BodyText &= DivDanZI & Chr(13) & "</div>" & Chr(13)
        End If
        If DivDanJu <> "" Then
            BodyText &= "<div class='单句'>" & Chr(13)
            BodyText &= DivDanJu & Chr(13) & "</div>" & Chr(13)
        End If
        BodyText &= "</body>" & Chr(13)
        ' No opening html or head tag is written here, so those can come only from Header.
        BodyText &= "</html>"
    End Sub

    Public Sub WriteCSS()
        Dim myDocumentFolder As String = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
        Dim htmlPath As String = "html"
        Dim myhtmlPath As String = IO.Path.Combine(myDocumentFolder, htmlPath, "mystyle.css")
        ' The writer creates or overwrites mystyle.css but not its folder, so Documents\html must
        ' already exist; RandomFileName's CreateDirectory makes it as a side effect.
        Dim myWriter As New IO.StreamWriter(myhtmlPath)

        myWriter.WriteLine("body{background-color:white;}" & Chr(13))
        myWriter.WriteLine("div{background-color:none;font-size:26;text-indent:55px;line-height:150%;}" & Chr(13))
        myWriter.WriteLine(".danzi{}" & Chr(13))
        myWriter.WriteLine(".danju{}" & Chr(13))
        ' The rule is split over three lines, so DefaultFontSize, for example 18, stands on a line
        ' by itself between font-size: and the closing brace.
        myWriter.WriteLine("a{text-decoration:none;font-family:simsun;font-size:")
        myWriter.WriteLine(DefaultFontSize)
        myWriter.WriteLine(";}" & Chr(13))
        myWriter.WriteLine(".平{color:blue;}" & Chr(13))
        myWriter.WriteLine(".仄{color:red;}" & Chr(13))
        myWriter.WriteLine(".疑{color:black;}" & Chr(13))
        myWriter.WriteLine(".拗{text-decoration:line-through;}" & Chr(13))
        myWriter.WriteLine(".救{text-decoration:underline;}" & Chr(13))

        myWriter.WriteLine(".多{font-family:simhei;font-weight:bold;}" & Chr(13))
        myWriter.WriteLine(".字{font-family:simhei;font-weight:bold;color:black;font-size:26;}" & Chr(13))
        myWriter.WriteLine("a:link{color:none;}" & Chr(13))
        myWriter.WriteLine("a:visited{color:none;}" & Chr(13))
        myWriter.WriteLine("a:hover{color:none;text-decoration:line;}" & Chr(13))
        myWriter.Close()
    End Sub

    Public Sub RandomFileName()
        Dim random As New Random
        '定义可用字符范围
        Dim characters As String = "abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789"
        ' 创建一个StringBuilder来构建文件名
        Dim name As New System.Text.StringBuilder()
        Dim myDocumentFolder As String
        Dim htmlPath As String
        ' Twenty characters, each drawn from 62 letters and digits, make the name, so older pages
        ' stay in the folder until DeleteTempFile clears it.
        For i As Integer = 0 To 19
            Dim c As Char = characters(random.Next(0, characters.Length))
            name.Append(c)
        Next
        HtmlFileName = String.Format("{0}.html", name.ToString())
        myDocumentFolder = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
        htmlPath = "html\temp"
        HtmlFileName = IO.Path.Combine(myDocumentFolder, htmlPath, HtmlFileName)
        ' CreateDirectory also creates Documents\html and does nothing when the folders already
        ' exist.
        System.IO.Directory.CreateDirectory(IO.Path.Combine(myDocumentFolder, htmlPath))
        Trace.WriteLine(HtmlFileName)
    End Sub

    Public Sub WriteHTML()

        GetHeader()

        GetBodyText()
        ' The name is picked after the body is built, so every WriteHTML call writes a new file
        ' instead of overwriting the last one.
        RandomFileName()

        Dim myWriter As New IO.StreamWriter(HtmlFileName)
        myWriter.WriteLine(Header)
        myWriter.WriteLine(BodyText)
        myWriter.Close()

    End Sub
End Module
