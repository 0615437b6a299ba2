''' <summary>
''' 插件各部分共用的状态和例程：配置、平水韵和简繁字典、查询选定的文字。
''' </summary>
Module GongYong

    Public Const AppName As String = "诗律检测"
    Public Ctp As Microsoft.Office.Tools.CustomTaskPane
    ''' <summary>
    ''' LookUpDic navigates this control's WebBrowser1, so Uct must be set before any lookup.
    ''' </summary>
    Public Uct As uctInfo
    Public Flag As Boolean
    Public SelectionText As String
    Public DataDir As String
    Public HtmlFileName As String

    '配置，"1"表示勾选
    Public DelNoneChinese As String = "1"
    Public SimpleTranTradition As String = "1"
    Public DefaultFontSize As Integer = 16
    Const ConfigFile As String = "config.txt"

    '平水韵：字 → "声调 韵目@声调 韵目@…"
    Public ZiDian As New Dictionary(Of String, String)
    '简繁对照：简体 → 繁體
    Public ZiDian2 As New Dictionary(Of String, String)

    '查询结果，YuanWen、Pingze、DuoYin同一下标，每句之后一个Chr(13)
    Public YuanWen(), Pingze() As String
    Public DuoYin() As Integer
    Public BodyText, DivDanZI, DivDanJu As String
    Public JuXing(), YunJiaoZi(), YunJiaoMing(), YunJiaoPZ() As String
    Public NumofSentence, NumofAverage As Integer
    Public TotalPZ, TotalYun As String

    Public Sub ReadConfig()
        ' DataDir is joined with no separator, so it must end with one. Lines without "=" are
        ' skipped, keys match exactly and case-sensitively, and a non-numeric font size makes CInt
        ' throw.
        For Each line As String In IO.File.ReadAllLines(DataDir & ConfigFile)
            Dim i As Integer = InStr(line, "=")
            If i = 0 Then Continue For
            Dim value As String = Trim(Mid(line, i + 1))
            Select Case Trim(Left(line, i - 1))
                Case "DelNoneChinese" : DelNoneChinese = value
                Case "SimpleTranTradition" : SimpleTranTradition = value
                Case "defaultfontsize" : DefaultFontSize = CInt(value)
            End Select
        Next
    End Sub

    Public Sub WriteConfig(ByVal key As String, ByVal value As String)
        Dim lines As New List(Of String)(IO.File.ReadAllLines(DataDir & ConfigFile))
        ' Matches the trimmed text before the first "=". Only the first matching line is replaced;
        ' otherwise the pair is appended. The whole file is rewritten either way.
        Dim i As Integer = lines.FindIndex(Function(line) Trim(Split(line, "=")(0)) = key)
        If i >= 0 Then lines(i) = key & "=" & value Else lines.Add(key & "=" & value)
        IO.File.WriteAllLines(DataDir & ConfigFile, lines)
    End Sub

    ''' <summary>
    ''' psy.txt读入ZiDian，ngram.txt读入ZiDian2。已读入的不再读；找不到资源返回False。
    ''' </summary>
    Public Function ReadTxtFromResources(ByVal name As String) As Boolean
        Using stream As IO.Stream = Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("Poem." & name)
            If stream Is Nothing Then Return False
            Dim dic As Dictionary(Of String, String) = If(name = "psy.txt", ZiDian, ZiDian2)
            ' A dictionary that is already filled is not read again.
            If dic.Count > 0 Then Return True
            Using reader As New IO.StreamReader(stream, Text.Encoding.UTF8)
                Do While reader.Peek() >= 0
                    ' A psy.txt line is "tone rhyme characters", and each of those characters gets
                    ' "tone rhyme@" appended. So 看, listed under two rhymes, ends as "上平 十四寒@去声
                    ' 十五翰@". Lines of other files map their first field to their second, and a
                    ' later line overwrites an earlier one.
                    Dim parts() As String = Split(reader.ReadLine(), " ")
                    If name <> "psy.txt" Then
                        ZiDian2(parts(0)) = parts(1)
                        Continue Do
                    End If
                    For Each zi As Char In parts(2)
                        If Not ZiDian.ContainsKey(zi) Then ZiDian(zi) = ""
                        ZiDian(zi) &= parts(0) & " " & parts(1) & "@"
                    Next
                Loop
            End Using
        End Using
        Return True
    End Function

    '一个字所在的各韵，每项是"声调 韵目"
    Function ZiYun(ByVal zi As String) As String()
        If Not ZiDian.ContainsKey(zi) Then Return New String() {}
        ' Drops the trailing "@" first, so 看 gives {"上平 十四寒", "去声 十五翰"} with no empty last item.
        Return Split(Left(ZiDian(zi), Len(ZiDian(zi)) - 1), "@")
    End Function

    '上平、下平是平声，上声、去声、入声是仄声
    Function PingSheng(ByVal yun As String) As Boolean
        Return Left(yun, 2) = "上平" Or Left(yun, 2) = "下平"
    End Function

    '各韵都是平声为平，都是仄声为仄，有平有仄或查不到为疑
    Function ZiPingZe(ByVal zi As String) As String
        Dim yun() As String = ZiYun(zi)
        ' 看 has 1 平 rhyme out of 2, so it is 疑. An unknown character has 0 rhymes and is 疑 too.
        Dim ping As Integer = yun.Count(AddressOf PingSheng)
        If yun.Length > 0 And ping = yun.Length Then Return "平"
        If yun.Length > 0 And ping = 0 Then Return "仄"
        Return "疑"
    End Function

    '简体转繁体，每处取最长的词条
    Function JianZhuanFan(ByVal text As String) As String
        ' ZiDian2 must be loaded first, because Max over no keys throws.
        Dim maxLen As Integer = ZiDian2.Keys.Max(Function(k) k.Length)
        Dim result As New Text.StringBuilder()
        Dim i As Integer = 0
        Do While i < text.Length
            Dim n As Integer = Math.Min(maxLen, text.Length - i)
            ' Shrinks from the longest key that fits down to 1. The longest entry wins, and a
            ' character with no entry is copied unchanged.
            Do While n > 1 And Not ZiDian2.ContainsKey(text.Substring(i, n))
                n -= 1
            Loop
            Dim ci As String = text.Substring(i, n)
            result.Append(If(ZiDian2.ContainsKey(ci), ZiDian2(ci), ci))
            i += n
        Loop
        Return result.ToString()
    End Function

    ''' <summary>
    ''' 查询选定的文字，分析后写成页面，在窗格中显示。
    ''' </summary>
    Public Sub LookUpDic(ByVal text As String)
        ' The text is converted first, so the lookups and the page use traditional text. With this
        ' option off, 黄 stays simplified and is not found.
        If SimpleTranTradition = "1" Then text = JianZhuanFan(text)

        '分句：Word的段落标记Chr(13)、手动换行Chr(11)和Chr(10)
        Dim Ju As New List(Of String)
        ' A CRLF pair yields an empty piece, which the check below drops.
        For Each line As String In Split(Replace(Replace(text, Chr(11), Chr(13)), Chr(10), Chr(13)), Chr(13))
            If DelNoneChinese = "1" Then
                ' Keeps only CJK Unified Ideographs and Extension A, so "白日依山尽，" counts as five
                ' characters.
                line = String.Concat(line.Where(Function(c) (c >= ChrW(&H4E00) And c <= ChrW(&H9FFF)) Or (c >= ChrW(&H3400) And c <= ChrW(&H4DBF))))
            End If
            If line <> "" Then Ju.Add(line)
        Next
        ' With nothing left, no page is written and the previous results stay.
        If Ju.Count = 0 Then Exit Sub

        Dim YW As New List(Of String), PZ As New List(Of String), DY As New List(Of Integer)
        Dim JuPZ As New List(Of String), JuYun As New List(Of String)
        For Each line As String In Ju
            Dim linePZ As String = ""
            For Each zi As Char In line
                YW.Add(zi) : PZ.Add(ZiPingZe(zi)) : DY.Add(ZiYun(zi).Length)
                linePZ &= PZ.Last
            Next
            ' The separator keeps the three arrays aligned. Two five-character lines give 12
            ' entries, with Chr(13), "" and 0 at indices 5 and 11.
            YW.Add(Chr(13)) : PZ.Add("") : DY.Add(0)
            JuPZ.Add(linePZ)
            Dim yun As String = ""
            For Each y As String In ZiYun(Right(line, 1))
                yun &= Split(y, " ")(1) & "@"
            Next
            JuYun.Add(If(yun = "", "查不到@", yun))
        Next
        YuanWen = YW.ToArray() : Pingze = PZ.ToArray() : DuoYin = DY.ToArray()
        NumofSentence = Ju.Count
        ' Taken from the first sentence only; the test below checks every sentence against it.
        NumofAverage = Len(Ju(0))
        TotalPZ = Join(JuPZ.ToArray(), Chr(13))
        TotalYun = Join(JuYun.ToArray(), Chr(13))
        ' An upper bound of NumofSentence gives one spare element.
        ReDim JuXing(NumofSentence), YunJiaoZi(NumofSentence), YunJiaoMing(NumofSentence), YunJiaoPZ(NumofSentence)
        DivDanJu = ""
        DivDanZI = ""

        ' Four or more sentences of 5 or 7 characters get the whole-poem analysis, and one to
        ' three get one analysis each. Anything else, such as "看你", gets the per-character
        ' listing.
        If (NumofAverage = 5 Or NumofAverage = 7) And Ju.All(Function(line) Len(line) = NumofAverage) Then
            If NumofSentence >= 4 Then
                QuanShiOutput()
            Else
                For JuXu As Integer = 0 To NumofSentence - 1
                    DanJuOutput(JuPZ(JuXu), Ju(JuXu), JuYun(JuXu), False, JuXu)
                Next
            End If
        Else
            '单字：列出每个字所在的韵和平仄
            For Each zi As String In YW.Distinct()
                If zi = Chr(13) Then Continue For
                DivDanZI &= "<p><a class='字'>" & Replace(Replace(zi, "&", "&amp;"), "<", "&lt;") & "</a>"
                If ZiYun(zi).Length = 0 Then
                    DivDanZI &= "在平水韵中查不到。</p>" & Chr(13)
                    Continue For
                End If
                DivDanZI &= "在平水韵中属："
                For Each y As String In ZiYun(zi)
                    DivDanZI &= y & "（" & If(PingSheng(y), "平", "仄") & "） "
                Next
                DivDanZI &= "</p>" & Chr(13)
            Next
        End If

        WriteHTML()
        Uct.WebBrowser1.Navigate(HtmlFileName)
        Trace.WriteLine(DateTime.Now & "查询" & Join(Ju.ToArray(), "/"))
    End Sub

End Module
