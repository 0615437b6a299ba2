''' <summary>
''' Builds an HTML report on the tonal pattern and rhyme of a poem, using per-line tone strings in
''' which each character is "平", "仄" or "疑" (undetermined, for a character with several readings or
''' missing from the 平水韵 data). DanJuOutput classifies one line into one of four types from its
''' second and last tones. It appends violation and rescue marks to the shared Pingze array, records
''' the line's type, last character, last tone and rhyme name in shared arrays, and appends the
''' line's paragraph to DivDanJu. QuanShiOutput splits the poem into lines and calls DanJuOutput for
''' each in order, because its later checks on type sequence and rhyme read those shared arrays. It
''' then replaces DivDanJu with the assembled report.
''' </summary>
Module Output

    ''' <summary>
    ''' Standard five-character pattern for each line type; DanJuOutput shows the one matching the
    ''' line's type as the reference pattern.
    ''' </summary>
    Public Const Jia5 As String = "仄仄平平仄"
    Public Const Yi5 As String = "平平仄仄平"
    Public Const Bing5 As String = "平平平仄仄"
    Public Const Ding5 As String = "仄仄仄平平"

    ''' <summary>
    ''' Each seven-character pattern is the five-character pattern of the same type with two
    ''' opposite tones in front, e.g. Jia7 = "平平" &amp; Jia5 and Yi7 = "仄仄" &amp; Yi5, so every
    ''' position check in the seven-character branch sits two places later than in the
    ''' five-character one.
    ''' </summary>
    Public Const Jia7 As String = "平平仄仄平平仄"
    Public Const Yi7 As String = "仄仄平平仄仄平"
    Public Const Bing7 As String = "仄仄平平平仄仄"
    Public Const Ding7 As String = "平平仄仄仄平平"

    '单句分析的输出
    Public Sub DanJuOutput(JuPingZe As String, YuanJu As String, YunMing As String, IsWholePoem As Boolean, JuXu As Integer) '句序JuXu从0开始计数

        '下面判断“救拗”的计数Pingze数组，和每一个Output分开计算救拗，避免重复计数。
        '如果NumofAverage=5，则第n句的救拗计数常数就是n*6，第n个Output就加上n*6。
        '如果NumofAverage=7，第n句的救拗计数常数是n*8.

        Dim LiuNianChangShu As Integer
        ' Worked example: a seven-character poem's third line (JuXu 2) gets offset 2*8 = 16, so
        ' its fourth character's marks go to Pingze(3 + 16) = Pingze(19).
        LiuNianChangShu = JuXu * (NumofAverage + 1)

        ' Drops the last character of the rhyme-name string, then keeps only the text after the
        ' last "@", e.g. "A@B@" becomes "A@B" and then "B"; a string without "@" is kept whole.
        YunMing = Microsoft.VisualBasic.Left(YunMing, Len(YunMing) - 1)
        ' The stored name is what QuanShiOutput compares between lines; an entry of "查不到" is
        ' treated there as a character whose rhyme could not be found.
        YunJiaoMing(JuXu) = YunMing.Split("@").Last '最后一个韵脚名

        ' Last character and last tone are stored per line so the whole-poem rhyme check can work
        ' on them without reparsing the text.
        YunJiaoZi(JuXu) = Microsoft.VisualBasic.Right(YuanJu, 1) '传进来的YuanJu最后一个必定是韵脚字
        YunJiaoPZ(JuXu) = Microsoft.VisualBasic.Right(JuPingZe, 1)

        Dim DivOutput, WuYan, ZhengYun, StandardPingZe As String, IsYunjiaoDuoYinZi As Boolean '输出，五言七言，拗救说明，标准平仄，韵脚是否多音字
        DivOutput = "" : WuYan = "" : ZhengYun = "" : StandardPingZe = "" : IsYunjiaoDuoYinZi = False
        Dim JuShu As Integer
        Dim PZ1, PZ2, PZ3, PZ4, PZ5, PZ6 As String
        Dim YuanZi1, YuanZi2, YuanZi3, YuanZi4, YuanZi5, YuanZi6 As String

        ' Only lengths 5 and 7 are analysed; any other length skips both branches below, so WuYan
        ' and StandardPingZe stay empty and JuXing(JuXu) keeps whatever it held before.
        JuShu = Len(JuPingZe)
        PZ1 = Microsoft.VisualBasic.Left(JuPingZe, 1)
        PZ2 = Microsoft.VisualBasic.Mid(JuPingZe, 2, 1)
        PZ3 = Microsoft.VisualBasic.Mid(JuPingZe, 3, 1)
        PZ4 = Microsoft.VisualBasic.Mid(JuPingZe, 4, 1)
        PZ5 = Microsoft.VisualBasic.Mid(JuPingZe, 5, 1)
        PZ6 = ""
        ' Mid past the end of the string returns "", so for a five-character line PZ6 and YuanZi6
        ' stay empty and never match any Case below.
        If JuShu > 6 Then PZ6 = Microsoft.VisualBasic.Mid(JuPingZe, 6, 1)
        Dim PZN As String = Microsoft.VisualBasic.Right(JuPingZe, 1)

        YuanZi1 = Microsoft.VisualBasic.Left(YuanJu, 1)
        YuanZi2 = Microsoft.VisualBasic.Mid(YuanJu, 2, 1)
        YuanZi3 = Microsoft.VisualBasic.Mid(YuanJu, 3, 1)
        YuanZi4 = Microsoft.VisualBasic.Mid(YuanJu, 4, 1)
        YuanZi5 = Microsoft.VisualBasic.Mid(YuanJu, 5, 1)
        YuanZi6 = ""
        If JuShu > 5 Then YuanZi6 = Microsoft.VisualBasic.Mid(YuanJu, 6, 1)
        Dim YuanZiN As String = Microsoft.VisualBasic.Right(YuanJu, 1)

        ' Five-character typing table: second 平 with last 平 is 乙, second 平 with last 仄 is 丙,
        ' second 仄 with last 平 is 丁, second 仄 with last 仄 is 甲; each matches the second and last
        ' tone of the constant it assigns.
        If JuShu = 5 Then
            WuYan = "五言诗"
            Select Case PZ2
                Case "平"
                    'PZN是韵脚字
                    If PZN = "平" Then
                        JuXing(JuXu) = "乙" : StandardPingZe = Yi5
                        ' In a 乙 line a 仄 first character leaves the level rhyme character with
                        ' only one level neighbour (孤平); a 平 third character counts as the rescue,
                        ' so the first slot gets " 拗" and the third " 救".
                        Select Case PZ1
                            Case "平"
                            Case "仄"
                                Pingze(0 + LiuNianChangShu) = Pingze(0 + LiuNianChangShu) & " 拗"
                                Select Case PZ3
                                    Case "平"
                                        ZhengYun = ZhengYun & "此句第1字" & "'" & YuanZi1 & "'" & "是仄声，犯孤平大拗，但第3字" & "'" & YuanZi3 & "'" & "是平声字，救回来了，不违反格律。"
                                        Pingze(2 + LiuNianChangShu) = Pingze(2 + LiuNianChangShu) & " 救"
                                    Case "仄"
                                        ZhengYun = ZhengYun & "此句第1字" & "'" & YuanZi1 & "'" & "是仄声，犯孤平大拗，但第3字" & "'" & YuanZi3 & "'" & "仍旧是仄声字，没有救，违反格律。"
                                    Case "疑"
                                        ZhengYun = ZhengYun & "此句第1字" & "'" & YuanZi1 & "'" & "是仄声，犯孤平大拗，需把第3字改成平声字相救。但第3字" & "'" & YuanZi3 & "'" & "平仄程序不能判断，请自行判断是否救了。"
                                End Select
                            Case "疑"
                                ZhengYun = ZhengYun & "第1字" & "'" & YuanZi1 & "'" & "是多音字或在平水韵中查不到音韵信息，平仄不能判断，程序不能判断此句是否犯孤平，请自行判断。"
                        End Select
                        ' The fourth character of a 乙 line must be 仄; a 平 here is reported as
                        ' unrescuable and marked, and 疑 only produces a warning with no mark.
                        Select Case PZ4
                            Case "仄"
                            Case "平"
                                ZhengYun = ZhengYun & "第4字" & "'" & YuanZi4 & "'" & "应仄而平，是大拗，且无可救。"
                                Pingze(3 + LiuNianChangShu) = Pingze(3 + LiuNianChangShu) & " 拗"
                            Case "疑"
                                ZhengYun = ZhengYun & "第4字" & "'" & YuanZi4 & "'" & "是多音字或在平水韵中查不到音韵信息，平仄不能判断，必须是仄声字。否则是大拗，且无可救。"
                        End Select

                    ElseIf PZN = "仄" Then
                        JuXing(JuXu) = "丙" : StandardPingZe = Bing5
                        Select Case PZ4
                            Case "仄"
                            Case "平"
                                ' For 丙, a 平 fourth character can be rescued by a 仄 third; the
                                ' first and third slots are both marked " 救" without checking the
                                ' first character's tone, which the message asks the user to
                                ' confirm.
                                Pingze(3 + LiuNianChangShu) = Pingze(3 + LiuNianChangShu) & " 拗"
                                Select Case PZ3
                                    Case "仄"
                                        ZhengYun = ZhengYun & "第4字" & "'" & YuanZi4 & "'" & "应仄而平，是大拗。但第3字" & "'" & YuanZi3 & "'" & "应平而仄，正好相救。请注意第1字还要确保为平声字，这样就不违反格律。"
                                        Pingze(0 + LiuNianChangShu) = Pingze(0 + LiuNianChangShu) & " 救"
                                        Pingze(2 + LiuNianChangShu) = Pingze(2 + LiuNianChangShu) & " 救"
                                    Case "平"
                                        ZhengYun = ZhengYun & "第4字" & "'" & YuanZi4 & "'" & "应仄而平，是大拗。但第3字" & "'" & YuanZi3 & "'" & "还是平声字，未救，违反格律。请把第3字改成仄声字，同时确保第1字是平声，这样相救。"
                                    Case "疑"
                                        ZhengYun = ZhengYun & "第4字" & "'" & YuanZi4 & "'" & "应仄而平，是大拗。但第3字" & "'" & YuanZi3 & "'" & "平仄不能确定。请确保第3字为仄声，第1字为平声，这样才符合格律。"
                                End Select
                            Case "疑"
                                ZhengYun = ZhengYun & "第4字" & "'" & YuanZi4 & "'" & "是多音字或在平水韵中查不到音韵信息，平仄不能判断，必须是仄声字。如果是平声字，则是大拗，但可救。救的方法是把第3字改为仄声，同时确保第1字是平声。"
                        End Select
                    ElseIf PZN = "疑" Then
                        ' For an undetermined last character JuXing holds a full explanation
                        ' sentence instead of a type name; the report splices it in after
                        ' "的一句，但因为", and the rhyme sentence and type-sequence check skip it.
                        JuXing(JuXu) = "疑。最后一字" & "'" & YuanZiN & "'" & "是多音字或在平水韵中查不到音韵信息，，无法判断平仄和句型。"
                        IsYunjiaoDuoYinZi = True
                    End If

                Case "仄"
                    If PZN = "平" Then
                        JuXing(JuXu) = "丁" : StandardPingZe = Ding5
                        ' 丁 line: a 平 third character makes three level tones at the end, and a 仄
                        ' fourth character breaks the required pattern; each is marked separately,
                        ' so a line can collect several messages.
                        Select Case PZ3
                            Case "平"
                                ZhengYun = ZhengYun & "第3字" & "'" & YuanZi3 & "'" & "应仄而平，这是三平调大拗，无救。请把第3字改为仄声字。"
                                Pingze(2 + LiuNianChangShu) = Pingze(2 + LiuNianChangShu) & " 拗"
                            Case "疑"
                                ZhengYun = ZhengYun & "第3字" & "'" & YuanZi3 & "'" & "是多音字或在平水韵中查不到音韵信息，平仄不能判断，请自行判断。如是平声字，则是三平调大拗，无救。确保第3字改为仄声字。"
                        End Select
                        Select Case PZ4
                            Case "仄"
                                ZhengYun = ZhengYun & "第4字" & "'" & YuanZi4 & "'" & "应平而仄，大拗，无救。请把第4字改为平声字。"
                                Pingze(3 + LiuNianChangShu) = Pingze(3 + LiuNianChangShu) & " 拗"
                            Case "疑"
                                ZhengYun = ZhengYun & "第4字" & "'" & YuanZi4 & "'" & "是多音字或在平水韵中查不到音韵信息，平仄不能判断。请确保是平声字，否则大拗，无救。"
                        End Select

                    ElseIf PZN = "仄" Then
                        JuXing(JuXu) = "甲" : StandardPingZe = Jia5
                        ' A 仄 fourth character in a 甲 line is marked 拗 here; the rescue it
                        ' suggests belongs to the following line, which this method does not
                        ' check.
                        Select Case PZ4
                            Case "仄"
                                Pingze(3 + LiuNianChangShu) = Pingze(3 + LiuNianChangShu) & " 拗"
                                ZhengYun = ZhengYun & "第4字" & "'" & YuanZi4 & "'" & "应平而仄，大拗，但可救。请把下一句（必定是乙种句）第3字改为平声字相救。"
                            Case "疑"
                                ZhengYun = ZhengYun & "第4字" & "'" & YuanZi4 & "'" & "是多音字或在平水韵中查不到音韵信息，平仄不能判断。如是仄声，则是大拗，但可救。请把下一句（必定是乙种句）第3字改为平声字相救。"
                        End Select
                    ElseIf PZN = "疑" Then
                        JuXing(JuXu) = "疑。最后一字" & "'" & YuanZiN & "'" & "是多音字或在平水韵中查不到音韵信息，无法判断平仄和句型。"
                        IsYunjiaoDuoYinZi = True
                    End If

                Case "疑"
                    ' With the second tone undetermined, the type is read from the fourth tone,
                    ' which in every five-character pattern is the opposite of the second, plus
                    ' the last tone. No violation checks run on this path, so ZhengYun stays
                    ' empty. If the fourth tone is known but the last is 疑, no branch matches and
                    ' JuXing(JuXu) is not set here.
                    If PZ4 = "仄" And PZN = "仄" Then
                        JuXing(JuXu) = "丙" : StandardPingZe = Bing5
                    ElseIf PZ4 = "仄" And PZN = "平" Then
                        JuXing(JuXu) = "乙" : StandardPingZe = Yi5
                    ElseIf PZ4 = "平" And PZN = "仄" Then
                        JuXing(JuXu) = "甲" : StandardPingZe = Jia5
                    ElseIf PZ4 = "平" And PZN = "平" Then
                        JuXing(JuXu) = "丁" : StandardPingZe = Ding5
                    ElseIf PZ4 = "疑" Then
                        JuXing(JuXu) = "疑。第2字" & "'" & YuanZi2 & "'" & "，第4字" & "'" & YuanZi4 & "'" & "是多音字或在平水韵中查不到音韵信息，软件均无法判断平仄和句型。"
                        IsYunjiaoDuoYinZi = True
                    End If
            End Select

        ElseIf JuShu = 7 Then
            WuYan = "七言诗"
            ' Seven-character typing is reversed relative to five: second 平 with last 平 is 丁,
            ' second 平 with last 仄 is 甲, second 仄 with last 平 is 乙, second 仄 with last 仄 is 丙,
            ' because the two prefixed characters flip the second position.
            Select Case PZ2
                Case "平"
                    If PZN = "平" Then
                        JuXing(JuXu) = "丁" : StandardPingZe = Ding7
                        Select Case PZ4
                            Case "平"
                                Pingze(3 + LiuNianChangShu) = Pingze(3 + LiuNianChangShu) & " 拗"
                                ZhengYun = ZhengYun & "第4字" & "'" & YuanZi4 & "'" & "应仄而平，是大拗，无救。请把第4字改为仄声字。"
                            Case "疑"
                                ZhengYun = ZhengYun & "第4字" & "'" & YuanZi4 & "'" & "是多音字或在平水韵中查不到音韵信息，，不能判断平仄。如是平声字，则是大拗，无救。请确定第4字为仄声字。"
                        End Select
                        ' Positions five and six of a seven-character 丁 line play the roles of
                        ' positions three and four in the five-character 丁 check above.
                        Select Case PZ5
                            Case "平"
                                Pingze(4 + LiuNianChangShu) = Pingze(4 + LiuNianChangShu) & " 拗"
                                ZhengYun = ZhengYun & "第5字" & "'" & YuanZi5 & "'" & "应仄而平，这是三平调大拗，无救。请把第5字改为仄声字。"
                            Case "疑"
                                ZhengYun = ZhengYun & "第5字" & "'" & YuanZi5 & "'" & "是多音字或在平水韵中查不到音韵信息，平仄不能判断，请自行判断。如是平声字，则是三平调大拗，无救。确保第5字改为仄声字。"
                        End Select
                        Select Case PZ6
                            Case "仄"
                                Pingze(5 + LiuNianChangShu) = Pingze(5 + LiuNianChangShu) & " 拗"
                                ZhengYun = ZhengYun & "第6字" & "'" & YuanZi6 & "'" & "应平而仄，大拗，无救。请把第6字改为平声字。"
                            Case "疑"
                                ZhengYun = ZhengYun & "第6字" & "'" & YuanZi6 & "'" & "是多音字或在平水韵中查不到音韵信息，平仄不能判断。请确保是平声字，否则大拗，无救。"
                        End Select

                    ElseIf PZN = "仄" Then
                        JuXing(JuXu) = "甲" : StandardPingZe = Jia7
                        Select Case PZ4
                            Case "平"
                                Pingze(3 + LiuNianChangShu) = Pingze(3 + LiuNianChangShu) & " 拗"
                                ZhengYun = ZhengYun & "第4字" & "'" & YuanZi4 & "'" & "应仄而平，大拗，不可救。"
                            Case "疑"
                                ZhengYun = ZhengYun & "第4字" & "'" & YuanZi4 & "'" & "是多音字或在平水韵中查不到音韵信息，平仄不能判断，请自行判断。如是平声，则是大拗，不可救。"
                        End Select
                        ' A 仄 sixth character in a 甲 line is marked as rescuable only by the next
                        ' line's fifth character, which is suggested but not checked here.
                        Select Case PZ6
                            Case "仄"
                                Pingze(5 + LiuNianChangShu) = Pingze(5 + LiuNianChangShu) & " 拗"
                                ZhengYun = ZhengYun & "第6字" & "'" & YuanZi6 & "'" & "应平而仄，大拗，但可救。请把下一句（必定是乙种句）第5字改为平声字相救。"
                            Case "疑"
                                ZhengYun = ZhengYun & "第6字" & "'" & YuanZi6 & "'" & "平仄不能判断。如是仄声，则是大拗，但可救。请把下一句（必定是乙种句）第5字改为平声字相救。"
                        End Select

                    ElseIf PZN = "疑" Then
                        JuXing(JuXu) = "疑。最后一字" & "'" & YuanZiN & "'" & "是多音字或在平水韵中查不到音韵信息，无法判断平仄和句型。"
                        IsYunjiaoDuoYinZi = True
                    End If

                Case "仄"
                    If PZN = "平" Then
                        JuXing(JuXu) = "乙" : StandardPingZe = Yi7
                        ' Same 孤平 rule as the five-character 乙 line, two places later: a 仄 third
                        ' character is 拗 and a 平 fifth character is its rescue.
                        Select Case PZ3
                            Case "平"
                            Case "仄"
                                Pingze(2 + LiuNianChangShu) = Pingze(2 + LiuNianChangShu) & " 拗"
                                Select Case PZ5
                                    Case "平"
                                        ZhengYun = ZhengYun & "此句第3字" & "'" & YuanZi3 & "'" & "是仄声，犯孤平大拗，但第5字" & "'" & YuanZi5 & "'" & "是平声字，救回来了，不违反格律。"
                                        Pingze(4 + LiuNianChangShu) = Pingze(4 + LiuNianChangShu) & " 救"
                                    Case "仄"
                                        ZhengYun = ZhengYun & "此句第3字" & "'" & YuanZi3 & "'" & "是仄声，犯孤平大拗，但第5字" & "'" & YuanZi5 & "'" & "仍旧是仄声字，没有救，违反格律。"
                                    Case "疑"
                                        ZhengYun = ZhengYun & "此句第3字" & "'" & YuanZi3 & "'" & "是仄声，犯孤平大拗，需把第5字改成平声字相救。但第5字" & "'" & YuanZi5 & "'" & "平仄程序不能判断，请自行判断是否救了。"
                                End Select
                            Case "疑"
                                ZhengYun = ZhengYun & "第3字" & "'" & YuanZi3 & "'" & "是多音字或在平水韵中查不到音韵信息，平仄不能判断，程序不能判断此句是否犯孤平，请自行判断。"
                        End Select
                        Select Case PZ4
                            Case "平"
                            Case "仄"
                                Pingze(3 + LiuNianChangShu) = Pingze(3 + LiuNianChangShu) & " 拗"
                                ZhengYun = ZhengYun & "第4字" & "'" & YuanZi4 & "'" & "应平而仄，是大拗，且无可救。"
                            Case "疑"
                                ZhengYun = ZhengYun & "第4字" & "'" & YuanZi4 & "'" & "是多音字或在平水韵中查不到音韵信息，平仄不能判断，请自行判断。必须是平声字。否则是大拗，且无可救。"
                        End Select
                        Select Case PZ6
                            Case "仄"
                            Case "平"
                                Pingze(5 + LiuNianChangShu) = Pingze(5 + LiuNianChangShu) & " 拗"
                                ZhengYun = ZhengYun & "第6字" & "'" & YuanZi6 & "'" & "应仄而平，是大拗，且无可救。"
                            Case "疑"
                                ZhengYun = ZhengYun & "第6字" & "'" & YuanZi6 & "'" & "是多音字或在平水韵中查不到音韵信息，平仄不能判断，请自行判断。必须是仄声字。否则是大拗，且无可救。"
                        End Select

                    ElseIf PZN = "仄" Then
                        JuXing(JuXu) = "丙" : StandardPingZe = Bing7
                        Select Case PZ4
                            Case "平"
                            Case "仄"
                                Pingze(3 + LiuNianChangShu) = Pingze(3 + LiuNianChangShu) & " 拗"
                                ZhengYun = ZhengYun & "第4字" & "'" & YuanZi4 & "'" & "应平而仄，大拗，且无救。"
                            Case "疑"
                                ZhengYun = ZhengYun & "第4字" & "'" & YuanZi4 & "'" & "平仄不能判断，请自行判断。必须是平声字，如果是仄声字，则是大拗，且无救。"
                        End Select
                        ' Mirrors the five-character 丙 rescue two places later: a 平 sixth
                        ' character is rescued by a 仄 fifth, and slots three and five get " 救"
                        ' without checking the third character's tone.
                        Select Case PZ6
                            Case "平"
                                Pingze(5 + LiuNianChangShu) = Pingze(5 + LiuNianChangShu) & " 拗"
                                Select Case PZ5
                                    Case "仄"
                                        Pingze(2 + LiuNianChangShu) = Pingze(2 + LiuNianChangShu) & " 救"
                                        Pingze(4 + LiuNianChangShu) = Pingze(4 + LiuNianChangShu) & " 救"
                                        ZhengYun = ZhengYun & "第6字" & "'" & YuanZi6 & "'" & "应仄而平，是大拗。但第5字" & "'" & YuanZi5 & "'" & "应平而仄，正好相救。请注意第3字还要确保为平声字，这样就不违反格律。"
                                    Case "平"
                                        ZhengYun = ZhengYun & "第6字" & "'" & YuanZi6 & "'" & "应仄而平，是大拗。但第5字" & "'" & YuanZi5 & "'" & "还是平声字，未救，违反格律。请把第5字改成仄声字，同时确保第3字是平声，这样相救。"
                                    Case "疑"
                                        ZhengYun = ZhengYun & "第6字" & "'" & YuanZi6 & "'" & "应仄而平，是大拗。但第5字" & "'" & YuanZi5 & "'" & "平仄不能确定。请确保第5字为仄声，第3字为平声，这样才符合格律。"
                                End Select
                            Case "疑"
                                ZhengYun = ZhengYun & "第6字" & "'" & YuanZi6 & "'" & "平仄不能确定。请确保第6字为仄声，如为平声，则把第5字改为仄声相救，同时确保第3字为平声，这样才符合格律。"
                        End Select
                    ElseIf PZN = "疑" Then
                        JuXing(JuXu) = "疑。最后一字" & "'" & YuanZiN & "'" & "是多音字或查不到该字在平水韵中的音韵，无法判断平仄和句型。"
                        IsYunjiaoDuoYinZi = True
                    End If

                Case "疑"
                    ' Fallback when the second tone is undetermined; in the seven-character
                    ' patterns the fourth tone equals the second, so this table reverses the
                    ' five-character fallback.
                    If PZ4 = "平" And PZN = "平" Then
                        JuXing(JuXu) = "乙" : StandardPingZe = Yi7
                    ElseIf PZ4 = "平" And PZN = "仄" Then
                        JuXing(JuXu) = "丙" : StandardPingZe = Bing7
                    ElseIf PZ4 = "仄" And PZN = "平" Then
                        JuXing(JuXu) = "丁" : StandardPingZe = Ding7
                    ElseIf PZ4 = "仄" And PZN = "仄" Then
                        JuXing(JuXu) = "甲" : StandardPingZe = Jia7
                    ElseIf PZ4 = "疑" Then
                        JuXing(JuXu) = "疑。第2字" & "'" & YuanZi2 & "'" & "，第4字" & "'" & YuanZi4 & "'" & "是多音字或在平水韵中查不到音韵信息，软件均无法判断平仄和句型。"
                        IsYunjiaoDuoYinZi = True
                    End If
            End Select
        End If

        '“分析”的总输出
        DivOutput = "<p>" & YuanJu & "（" & JuPingZe & "），" & "这是" & WuYan
        ' IsYunjiaoDuoYinZi is set whenever the type stays undetermined, including an undetermined
        ' second and fourth character, not only an undetermined last character.
        If IsYunjiaoDuoYinZi = True Then
            DivOutput = DivOutput & "的一句，但因为" & JuXing(JuXu)
        Else
            DivOutput = DivOutput & JuXing(JuXu) & "种句，标准平仄格式是：" & StandardPingZe & "。"
        End If
        ' A line typed through the fourth-character fallback never gets a ZhengYun message, so it
        ' reaches the "compliant" sentence without position checks.
        If ZhengYun = "" And IsYunjiaoDuoYinZi = False Then
            DivOutput = DivOutput & "这句是律句，符合平仄格律。"
        Else : DivOutput = DivOutput & ZhengYun
        End If
        ' Only 乙 and 丁 lines end on a level tone, so only they get a rhyme sentence; an
        ' explanation sentence in JuXing never equals either name.
        If JuXing(JuXu) = "乙" Or JuXing(JuXu) = "丁" Then DivOutput = DivOutput & "韵脚是" & "'" & YunJiaoZi(JuXu) & "'" & "，押平水韵" & YunJiaoMing(JuXu) & "韵。"
        ' DivDanJu only grows here; QuanShiOutput later wraps the accumulated paragraphs and
        ' overwrites DivDanJu with the full report.
        DivDanJu = DivDanJu & DivOutput & "<p/>"
        '单句输出完毕
    End Sub

    '全诗内容句型用韵分析，目前只支持每次对一首一首诗进行分析。
    Public Sub QuanShiOutput()
        Dim YuanJu, GeLv, WuYan As String
        YuanJu = ""
        GeLv = ""
        WuYan = ""

        ' Any line count other than 4 or 8, including odd counts, is labelled 排律.
        If NumofSentence = 4 Then
            GeLv = "绝句"
        ElseIf NumofSentence = 8 Then
            GeLv = "律诗"
        Else : GeLv = "排律"
        End If

        ' Any length other than 5 is labelled 七言, even though DanJuOutput only analyses lengths 5
        ' and 7.
        If NumofAverage = 5 Then
            WuYan = "五言"
        Else : WuYan = "七言"
        End If

        '原文、全诗的平仄、用韵字，组合成数组
        Dim YJArray(), PZArray(), YunArray() As String
        Dim AllYuanJu As String = ""
        For y As Integer = 0 To UBound(YuanWen, 1)
            AllYuanJu = AllYuanJu & YuanWen(y) '原文每句原来已有回车
        Next
        ' Each original line already ends with a carriage return, so the final one is removed
        ' before splitting; e.g. "AB" & vbCr & "CD" & vbCr becomes two elements instead of two
        ' plus an empty one.
        AllYuanJu = Microsoft.VisualBasic.Left(AllYuanJu, Microsoft.VisualBasic.Len(AllYuanJu) - 1)
        YJArray = Split(AllYuanJu, vbCr)

        ' PZArray and YunArray are indexed with the same line numbers as YJArray, so each must
        ' have at least as many entries as there are lines or the loop below fails.
        PZArray = Split(TotalPZ, vbCr)
        YunArray = Split(TotalYun, vbCr)

        '单句分析的输出
        For JuXu As Integer = 0 To YJArray.Length - 1
            DanJuOutput(PZArray(JuXu), YJArray(JuXu), YunArray(JuXu), True, JuXu)
        Next

        '全诗的平仄、句型、用韵
        '句型组合分析.................................................
        Dim JuXingZuHe As Boolean = False
        Dim JuXingZuHeStr, JuXingZuHeStrAll As String
        JuXingZuHeStr = "" : JuXingZuHeStrAll = ""
        '下面是首句分别为甲、丁、丙、乙的四种句型组合。
        Dim JuZuHe(4) As String
        Dim ZhengJuZuHe As String = ""
        JuZuHe(0) = "甲乙丙丁甲乙丙丁甲乙丙丁甲乙丙丁甲乙丙丁甲乙丙丁"
        JuZuHe(1) = "丁乙丙丁甲乙丙丁甲乙丙丁甲乙丙丁甲乙丙丁甲乙丙丁"
        JuZuHe(2) = "丙丁甲乙丙丁甲乙丙丁甲乙丙丁甲乙丙丁甲乙丙丁甲乙"
        JuZuHe(3) = "乙丁甲乙丙丁甲乙丙丁甲乙丙丁甲乙丙丁甲乙丙丁甲乙"

        JuXingZuHeStr = "<p><a style='font-family:simhei;font-size:26;'>" & "平仄分析：</a>"
        ' An undetermined first line stores its explanation text starting with "疑", so no
        ' reference sequence can be chosen.
        If Microsoft.VisualBasic.Left(JuXing(0), 1) = "疑" Then
            JuXingZuHeStr = JuXingZuHeStr & "因为首句句型无法判定，所以全诗句型组合需要自行分析。"
        Else
            '确定首句句型是四个句型组合中的哪一个
            For JuZuHeXu As Integer = 0 To 3
                ' If JuXing(0) is none of the four names, ZhengJuZuHe stays "" and every Mid below
                ' returns "", so every line is reported as mismatched.
                If JuXing(0) = Microsoft.VisualBasic.Left(JuZuHe(JuZuHeXu), 1) Then
                    ZhengJuZuHe = JuZuHe(JuZuHeXu)
                    Exit For
                End If
            Next
            ' The full JuXing value is compared but only its first character goes into the
            ' summary, so an undetermined line shows as "疑" in the summary and always counts as a
            ' mismatch. Example: first line 丁 selects sequence 1, so the third line (Xu 2) is
            ' expected to be 丙.
            For Xu = 0 To UBound(JuXing, 1) - 1
                JuXingZuHeStrAll = JuXingZuHeStrAll & Microsoft.VisualBasic.Left(JuXing(Xu), 1)
                If JuXing(Xu) <> Microsoft.VisualBasic.Mid(ZhengJuZuHe, Xu + 1, 1) Then
                    JuXingZuHeStr = JuXingZuHeStr & "第" & Xu + 1 & "句是" & JuXing(Xu) & "种句，句型有误，应当改成" & Microsoft.VisualBasic.Mid(ZhengJuZuHe, Xu + 1, 1) & "种句。"
                    JuXingZuHe = True
                End If
            Next
            If JuXingZuHe = True Then
                JuXingZuHeStr = JuXingZuHeStr & "这首诗的句型组合是：" & JuXingZuHeStrAll & "。有些句子不符合组合规则。"
            Else
                JuXingZuHeStr = JuXingZuHeStr & "这首诗的句型组合是：" & JuXingZuHeStrAll & "，完全符合句型组合规则。"
            End If
        End If
        JuXingZuHeStr = JuXingZuHeStr & "</p>"

        '用韵分析................................................
        Dim AllYunJiaoZi, YunTing, YunJiaoStr As String '全诗所有韵脚字，所押的韵，用韵分析的总报告
        AllYunJiaoZi = "" : YunTing = "" : YunJiaoStr = ""
        Dim YornotYunJiao, NgYunJiao, IsLinYun As Boolean
        YornotYunJiao = True : NgYunJiao = False : IsLinYun = False

        '十三辙表
        Dim ShiSanZhe(11) As String
        ShiSanZhe(0) = "一東二冬"
        ShiSanZhe(1) = "三江七陽"
        ShiSanZhe(2) = "四支五微八齊十灰"
        ShiSanZhe(3) = "六魚七虞"
        ShiSanZhe(4) = "九佳十灰"
        ShiSanZhe(5) = "二蕭三肴四豪"
        ShiSanZhe(6) = "九佳六麻"
        ShiSanZhe(7) = "八庚九青十蒸"
        ShiSanZhe(8) = "十三覃十四鹽十五咸"
        ShiSanZhe(9) = "十一真十二文十三元"
        ShiSanZhe(10) = "十三元十四寒十五刪一先"

        YunJiaoStr = "<p><a style='font-family:simhei;font-size:26;'>" & "用韵分析：</a>"
        ' The poem's rhyme is taken from the second line if it ends level, otherwise the fourth;
        ' indices 1 and 3 are read, so at least four analysed lines are expected.
        If YunJiaoPZ(1) = "平" Then
            YunJiaoStr = YunJiaoStr & "这首诗押平水韵" & YunJiaoMing(1) & "韵。"
            YunTing = YunJiaoMing(1)
            YornotYunJiao = True
        ElseIf YunJiaoPZ(3) = "平" Then
            YunJiaoStr = YunJiaoStr & "这首诗押平水韵" & YunJiaoMing(3) & "韵。"
            YunTing = YunJiaoMing(3)
            YornotYunJiao = True
        Else
            YornotYunJiao = False
            YunJiaoStr = YunJiaoStr & "第2句第4句的末字" & "'" & Microsoft.VisualBasic.Right(YJArray(1), 1) & Microsoft.VisualBasic.Right(YJArray(3), 1) & "'都是仄声字，不能押韵，无法进行全诗用韵分析。"
        End If

        If YornotYunJiao = True Then '开始用韵分析
            ' 甲 and 丙 first lines end oblique and need no rhyme; 乙, 丁 and undetermined first lines
            ' go through the rhyme check.
            If JuXing(0) = "甲" Or JuXing(0) = "丙" Then
                YunJiaoStr = YunJiaoStr & "首句不需要押韵。"
            Else
                If YunJiaoPZ(0) = "仄" Then
                    YunJiaoStr = YunJiaoStr & "首句需要押韵，但首句尾字" & "'" & Microsoft.VisualBasic.Right(YJArray(0), 1) & "'是仄声字，不能押韵。"
                    NgYunJiao = True
                Else
                    If YunJiaoMing(0) = YunTing Then
                        AllYunJiaoZi = AllYunJiaoZi & YunJiaoZi(0)
                        YunJiaoStr = YunJiaoStr & "首句末字" & "'" & Microsoft.VisualBasic.Right(YJArray(0), 1) & "'押韵。"
                    Else
                        ' A first-line rhyme that is neither the poem's rhyme nor a neighbour sets
                        ' NgYunJiao but is left out of AllYunJiaoZi.
                        For Xu = 0 To 11 '判断是否邻韵字相押
                            ' A neighbouring rhyme is one that shares a group with YunTing, so the
                            ' group must hold both names. 九佳, 十灰 and 十三元 each appear in two groups.
                            If InStr(ShiSanZhe(Xu), YunJiaoMing(0)) <> 0 And InStr(ShiSanZhe(Xu), YunTing) <> 0 Then
                                IsLinYun = True
                                AllYunJiaoZi = AllYunJiaoZi & YunJiaoZi(0)
                                YunJiaoStr = YunJiaoStr & "首句末字" & "'" & Microsoft.VisualBasic.Right(YJArray(0), 1) & "'，押邻韵" & YunJiaoMing(0) & "。"
                                Exit For
                            End If
                        Next
                        If IsLinYun = False Then
                            NgYunJiao = True
                            YunJiaoStr = YunJiaoStr & "首句应当押韵。首句末字" & "'" & Microsoft.VisualBasic.Right(YJArray(0), 1) & "'虽然是平声字，但它是" & YunJiaoMing(0) & "，或者是多音字，软件不能确认与" & YunTing & "韵相押。"
                        End If
                    End If
                End If
            End If

            ' Steps through the third, fifth, … lines (index 2, 4, …); these must not end on a
            ' level tone.
            For Xu = 2 To NumofSentence - 1 Step 2
                If YunJiaoPZ(Xu) = "平" Then
                    NgYunJiao = True
                    YunJiaoStr = YunJiaoStr & "第" & Xu + 1 & "句是奇数句，不需要押韵。但末字" & "'" & Microsoft.VisualBasic.Right(YJArray(Xu), 1) & "'是平声字，请改为仄声字。"
                End If
            Next

            ' Steps through the second, fourth, … lines; each one's last character is added to
            ' AllYunJiaoZi even when it fails, so the duplicate check below covers every even
            ' line.
            For Xu = 1 To NumofSentence - 1 Step 2
                AllYunJiaoZi = AllYunJiaoZi & YunJiaoZi(Xu)
                If YunJiaoPZ(Xu) = "仄" Then
                    NgYunJiao = True
                    YunJiaoStr = YunJiaoStr & "第" & Xu + 1 & "句是偶数句，一定要押韵。但末字" & "'" & Microsoft.VisualBasic.Right(YJArray(Xu), 1) & "'是仄声字不能押韵，请改为平声字。"
                Else
                    If YunJiaoMing(Xu) <> YunTing Then
                        NgYunJiao = True
                        ' "查不到" as the stored name gets the "several readings" message instead of
                        ' naming a rhyme.
                        If YunJiaoMing(Xu) <> "查不到" Then
                            YunJiaoStr = YunJiaoStr & "第" & Xu + 1 & "句是偶数句，一定要押韵。末字" & "'" & Microsoft.VisualBasic.Right(YJArray(Xu), 1) & "'虽是平声字，但它是" & YunJiaoMing(Xu) & "韵，或者是多音字，软件不能确定它和" & YunTing & "韵相押，请查证。"
                        Else
                            YunJiaoStr = YunJiaoStr & "第" & Xu + 1 & "句是偶数句，一定要押韵。末字" & "'" & Microsoft.VisualBasic.Right(YJArray(Xu), 1) & "'是多音字，软件无法确定它是否押韵，请自行查证判断。"
                        End If
                    Else
                        YunJiaoStr = YunJiaoStr & "第" & Xu + 1 & "句末字" & "'" & Microsoft.VisualBasic.Right(YJArray(Xu), 1) & "'押韵。"
                    End If
                End If
            Next

            YunJiaoStr = YunJiaoStr & "全诗的韵脚字是" & "'" & AllYunJiaoZi & "'。"

            '检查全诗韵脚字重复
            Dim IsYunJiaoZiRepeat As Boolean = False
            Dim first_xu As Integer = -1
            Dim second_xu As Integer = -1
            ' Compares every pair of collected rhyme characters, so a character used three times
            ' produces three messages, for pairs (1,2), (1,3) and (2,3). Positions count within
            ' AllYunJiaoZi, not line numbers: when the first line rhymes, position 2 is the second
            ' line.
            For Xu1 = 0 To AllYunJiaoZi.Length - 2
                For Xu2 = Xu1 + 1 To AllYunJiaoZi.Length - 1
                    If AllYunJiaoZi(Xu1) = AllYunJiaoZi(Xu2) Then
                        IsYunJiaoZiRepeat = True
                        NgYunJiao = True
                        first_xu = Xu1
                        second_xu = Xu2
                        YunJiaoStr = YunJiaoStr & "第 " & first_xu + 1 & " 和第 " & second_xu + 1 & " 个韵脚字" & "'" & AllYunJiaoZi(second_xu) & "'重复，请修改。"
                    End If
                Next
            Next
        End If

        ' NgYunJiao is set by any failed first-line, odd-line, even-line or duplicate check, and
        ' decides which closing sentence is used.
        If YornotYunJiao = True Then
            If NgYunJiao = True Then
                YunJiaoStr = YunJiaoStr & "有部分韵脚字软件不能确定符合用韵规则，请自行确定。"
            Else
                YunJiaoStr = YunJiaoStr & "全部符合用韵规则。另请人工检查，最好不要用完全同音的韵脚字，例如'潮'和'嘲'。"
            End If
        End If
        YunJiaoStr = YunJiaoStr & "</p>" '结束全诗用韵分析

        ' The header states the line count and length, and the form label chosen from
        ' NumofSentence and NumofAverage.
        YuanJu = "<p>选定的诗句共" & NumofSentence & "句，每句" & NumofAverage & "字。"
        YuanJu = YuanJu & "软件按照" & WuYan & GeLv & "格式进行格律分析。如果您写的是古体诗，则不必参照本软件的分析。</p>"
        '总分析.........................................................
        YuanJu = YuanJu & "<div class='yongyun'>" & YunJiaoStr & "</div>"

        ' Fixed paragraph: meter units and parallelism are not analysed.
        YuanJu = YuanJu & "<p><a style='font-family:simhei;font-size:26;'>" & "音步对仗：</a>格律诗诗句讲究音步，音步不能跨意义单位。8句的律诗，中间两联四句常规要对仗。10句以上的排律，除首尾联外，中间联全部要对仗。本软件暂时还无法分析音步和对仗，请自行分析检查。</p>"

        ' Report order: header, rhyme analysis, fixed paragraph, type-sequence analysis, then the
        ' per-line paragraphs collected in DivDanJu.
        YuanJu = YuanJu & JuXingZuHeStr & "<div class='juxing'>" & DivDanJu & "</div>"
        ' DivDanJu now holds the whole report in place of the per-line paragraphs alone.
        DivDanJu = YuanJu
        '分析全过程完毕§
    End Sub

End Module
