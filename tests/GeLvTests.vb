''' <summary>
''' 分析所依据的规则：句型、孤平、丙种句相救、三平调、句型组合和用韵。
''' </summary>
Public Class GeLvTests

    '选定的诗句交给LookUpDic，返回分析
    Private Function FenXi(ParamArray ju As String()) As String
        ' Loading again is cheap, because filled dictionaries are not reread.
        ReadTxtFromResources("psy.txt")
        ReadTxtFromResources("ngram.txt")
        DataDir = AppDomain.CurrentDomain.BaseDirectory
        ' Set explicitly so that options left by earlier tests cannot change the result.
        DelNoneChinese = "1" : SimpleTranTradition = "1"
        ' LookUpDic navigates Uct.WebBrowser1, so a throwaway control is supplied and cleared
        ' afterwards.
        Uct = New uctInfo()
        Try
            ' Each argument becomes one sentence; the trailing Chr(13) adds an empty piece that
            ' LookUpDic drops.
            LookUpDic(Join(ju, Chr(13)) & Chr(13))
        Finally
            Uct = Nothing
        End Try
        ' JuXing and Pingze stay in the module for the asserts after this returns.
        Return DivDanJu
    End Function

    <Fact>
    Sub JuXing_CongPingZeTuiDuan()
        FenXi("白日春山月", "春山白日流", "春山花白日", "白日月春山")
        ' JuXing has NumofSentence + 1 elements, so only the first four are compared.
        Assert.Equal({"甲", "乙", "丙", "丁"}, JuXing.Take(4))
        FenXi("春山白日春山月", "白日春山白日流", "白日春山花白日", "春山白日月春山")
        Assert.Equal({"甲", "乙", "丙", "丁"}, JuXing.Take(4))
        '第2字是疑，按第4字推断
        FenXi("春看白日流", "白看春山月")
        Assert.Equal({"乙", "甲"}, JuXing.Take(2))
        FenXi("白看春山白日流")
        Assert.Equal("乙", JuXing(0))
    End Sub

    <Fact>
    Sub GuPing_DiSanZiXiangJiu()
        Dim fenxi = Me.FenXi("白山春日流", "白山月日流")
        Assert.Contains("此句第1字'白'是仄声，犯孤平大拗，但第3字'春'是平声字，救回来了", fenxi)
        Assert.Contains("此句第1字'白'是仄声，犯孤平大拗，但第3字'月'仍旧是仄声字，没有救", fenxi)
        ' Pingze holds one entry per character plus an empty one after each sentence. So Skip(6)
        ' passes five characters and one separator to reach the second sentence.
        Assert.Equal({"仄 拗", "平", "平 救"}, Pingze.Take(3))
        Assert.Equal({"仄 拗", "平", "仄"}, Pingze.Skip(6).Take(3))
        fenxi = Me.FenXi("白日白山春日流")
        Assert.Contains("此句第3字'白'是仄声，犯孤平大拗，但第5字'春'是平声字，救回来了", fenxi)
        ' In a seven-character line, Skip(2) lands on characters 3 to 5.
        Assert.Equal({"仄 拗", "平", "平 救"}, Pingze.Skip(2).Take(3))
    End Sub

    <Fact>
    Sub BingZhongJu_DiSiZiDiSanZiXiangJiu()
        Dim fenxi = Me.FenXi("春山白花日", "春山花花日")
        Assert.Contains("第4字'花'应仄而平，是大拗。但第3字'白'应平而仄，正好相救。", fenxi)
        Assert.Contains("第4字'花'应仄而平，是大拗。但第3字'花'还是平声字，未救", fenxi)
        ' Pingze entries carry marks after the tone: 拗 on the faulty character and 救 on those that
        ' offset it.
        Assert.Equal({"平 救", "平", "仄 救", "平 拗", "仄"}, Pingze.Take(5))
    End Sub

    <Fact>
    Sub SanPingDiao()
        Assert.Contains("第3字'春'应仄而平，这是三平调大拗", FenXi("白日春山花"))
        Assert.Contains("第5字'春'应仄而平，这是三平调大拗", FenXi("春山白日春山花"))
    End Sub

    <Fact>
    Sub JuXingZuHe()
        Dim fenxi = Me.FenXi("白日春山月", "白日春山月", "春山白日流", "春山白日流")
        Assert.Contains("第2句是甲种句，句型有误，应当改成乙种句。第3句是乙种句，句型有误，应当改成丙种句。", fenxi)
        Assert.Contains("这首诗的句型组合是：甲甲乙乙。有些句子不符合组合规则。", fenxi)
        '七言首句末字是疑，句型无法判定
        fenxi = Me.FenXi("白日春山春日你", "白日春山白日流", "白日春山花白日", "春山白日月春山")
        Assert.StartsWith("疑。最后一字'你'", JuXing(0))
        Assert.Contains("因为首句句型无法判定", fenxi)
        Assert.DoesNotContain("句型有误", fenxi)
    End Sub

    <Fact>
    Sub YongYun()
        '首句押韵，第3句末字是平声，韵脚字重复
        Dim fenxi = Me.FenXi("春山白日流", "白日月春秋", "春山白日秋", "春山白日流")
        Assert.Contains("这首诗押平水韵十一尤韵。首句末字'流'押韵。", fenxi)
        Assert.Contains("第3句是奇数句，不需要押韵。但末字'秋'是平声字，请改为仄声字。", fenxi)
        Assert.Contains("第 1 和第 3 个韵脚字'流'重复，请修改。", fenxi)
        Assert.Contains("有部分韵脚字软件不能确定符合用韵规则", fenxi)
        '邻韵：三江与七陽同在一辙，一東与七陽不同辙
        fenxi = Me.FenXi("春山白日江", "白日月春陽", "白日春山月", "春山白日香")
        Assert.Contains("首句末字'江'，押邻韵三江。", fenxi)
        fenxi = Me.FenXi("春山白日東", "白日月春陽", "白日春山月", "春山白日香")
        Assert.Contains("首句应当押韵。首句末字'東'虽然是平声字，但它是一東", fenxi)
        '偶数句末字是仄声或不同韵
        fenxi = Me.FenXi("白日春山月", "春山白日流", "春山花白日", "白日月春雨", "白日春山月", "春山白日陽")
        Assert.Contains("第4句是偶数句，一定要押韵。但末字'雨'是仄声字不能押韵", fenxi)
        Assert.Contains("第6句是偶数句，一定要押韵。末字'陽'虽是平声字，但它是七陽韵", fenxi)
    End Sub
End Class
