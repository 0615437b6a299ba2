''' <summary>
''' 查询窗格打开时，选定的文字经 ThisAddIn 的 WindowSelectionChange 交给 LookUpDic 分析。
''' </summary>
Public Class ChaXunTests

    <Fact>
    Sub XuanDingJueJu_FenXiQuanShi()
        Dim host = Start()
        Try
            Dian(host, "btnShowInfo")
            ' Punctuation is stripped and 黄 becomes 黃, leaving four five-character sentences. So
            ' LookUpDic takes the whole-poem path and rhymes on 樓.
            Dim page = XuanDing(host, "白日依山尽，" & vbLf & "黄河入海流。" & vbLf & "欲穷千里目，" & vbLf & "更上一层楼。" & vbLf)
            ' 白 is 仄: every rhyme found for it has a 仄 tone.
            Assert.Contains("<a Class='zi 仄 单字' href='白'>白</a>", page)
            Assert.Contains("<a Class='zi 疑 多 单字' href='更'>更</a>", page)
            Assert.Contains("选定的诗句共4句，每句5字。软件按照五言绝句格式", page)
            Assert.Contains("这首诗的句型组合是：甲乙丙丁，完全符合句型组合规则。", page)
            Assert.Contains("这首诗押平水韵十一尤韵。首句不需要押韵。第2句末字'流'押韵。第4句末字'樓'押韵。", page)
            Assert.Contains("全部符合用韵规则", page)
            ' The sentence shows 黃, as converted.
            Assert.Contains("<p>黃河入海流（平平仄仄平），这是五言诗乙种句，标准平仄格式是：平平仄仄平。这句是律句", page)
        Finally
            GuanBi(host)
        End Try
    End Sub

    <Fact>
    Sub XuanDingJiJu_ZhiFenXiDanJu()
        Dim host = Start()
        Try
            Dian(host, "btnShowInfo")
            ' Two sentences are fewer than four, so each is analysed on its own and no whole-poem
            ' section appears.
            Dim page = XuanDing(host, "国破山河在，" & vbLf & "城春草木深。")
            Assert.Contains("<p>國破山河在（仄仄平平仄），这是五言诗甲种句", page)
            Assert.Contains("<p>城春草木深（平平仄仄疑），这是五言诗的一句，但因为疑。最后一字'深'", page)
            Assert.DoesNotContain("平仄分析", page)
        Finally
            GuanBi(host)
        End Try
    End Sub

    <Fact>
    Sub XuanDingDanZi_LieChuYunHePingZe()
        Dim host = Start()
        Try
            Dian(host, "btnShowInfo")
            ' Two characters fit neither five nor seven, so the page lists each character, with
            ' 看's two rhymes in psy.txt order.
            Dim page = XuanDing(host, "看你")
            Assert.Contains("<a class='字'>看</a>在平水韵中属：上平 十四寒（平） 去声 十五翰（仄）", page)
            Assert.Contains("<a class='字'>你</a>在平水韵中查不到。", page)
            Assert.DoesNotContain("<div class='单句'>", page)
        Finally
            GuanBi(host)
        End Try
    End Sub

    <Fact>
    Sub FuXuanKuangGuanDiao_BuShanBiaoDianBuZhuanFanTi()
        Dim host = Start()
        Try
            ' With both options off, punctuation stays and no conversion runs, so 。 is listed as a
            ' character and 黄 is not found.
            CType(host.RibbonControls("checkbox1"), CheckBox).Checked = False
            CType(host.RibbonControls("checkbox2"), CheckBox).Checked = False
            Dian(host, "btnShowInfo")
            Dim page = XuanDing(host, "黄河入海流。")
            Assert.Contains("<a class='字'>。</a>在平水韵中查不到。", page)
            Assert.Contains("<a class='字'>黄</a>在平水韵中查不到。", page)
        Finally
            ' Restored so later tests start with both options on.
            CType(host.RibbonControls("checkbox1"), CheckBox).Checked = True
            CType(host.RibbonControls("checkbox2"), CheckBox).Checked = True
            GuanBi(host)
        End Try
    End Sub

    <Fact>
    Sub KongXuanDingHeFeiZhongWen_BuXieYe()
        Dim host = Start()
        Try
            Dian(host, "btnShowInfo")
            ' Every character is non-Chinese, so LookUpDic finds no sentence and returns before
            ' writing a page.
            Assert.Null(XuanDing(host, "Li Bai, 701."))
            ' With the document empty, the selected text is empty too, so again no page is
            ' written.
            host.DocumentBox.Text = ""
            Assert.Null(XuanDing(host, ""))
        Finally
            GuanBi(host)
        End Try
    End Sub

    <Fact>
    Sub ShiLiShi_XuanDingLvShiBingFenXi()
        Dim host = Start()
        Try
            Dian(host, "btnExample")
            Assert.StartsWith("示例诗" & vbCr, host.DocumentText)
            Assert.True(Ctp.Visible)
            ' The example's first line is selected with its punctuation and LF still in place.
            Assert.StartsWith("故人具鸡黍，" & vbLf, host.DocumentBox.SelectedText)
            Dim page = IO.File.ReadAllText(HtmlFileName)
            ' Eight five-character sentences take the whole-poem path.
            Assert.Contains("选定的诗句共8句，每句5字。软件按照五言律诗格式", page)
            Assert.Contains("这首诗押平水韵六麻韵。", page)
            Assert.Contains("这首诗的句型组合是：丙丁甲乙丙丁甲乙，完全符合句型组合规则。", page)
        Finally
            GuanBi(host)
        End Try
    End Sub

    <Fact>
    Sub ShiYongShuoMing_DaKaiWenDang()
        Dim host = Start()
        Try
            Dian(host, "btnReadme")
            Assert.StartsWith("诗律检测使用说明" & vbCr, host.DocumentText)
        Finally
            GuanBi(host)
        End Try
    End Sub
End Class
