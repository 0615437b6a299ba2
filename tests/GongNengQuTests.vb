<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' 功能区各按钮和复选框，经宿主按 VSTO 的顺序加载的 ThisAddIn 和 Ribbon1。
''' </summary>
Public Class GongNengQuTests

    ''' <summary>
    ''' xUnit builds a new class instance for each test, so this copy of config.txt is taken before
    ''' that test edits it, and HuanYuan writes it back.
    ''' </summary>
    Private ReadOnly YuanPeiZhi As String = IO.File.ReadAllText(AppDomain.CurrentDomain.BaseDirectory & "config.txt")

    Private Sub HuanYuan()
        IO.File.WriteAllText(AppDomain.CurrentDomain.BaseDirectory & "config.txt", YuanPeiZhi)
    End Sub

    <Fact>
    Sub QiDong_DuPeiZhi_XieYangShi_KaiRiZhi()
        ' The size is swapped before Start so that the add-in reads 22 while it loads. This relies
        ' on the stock config holding defaultfontsize=16.
        IO.File.WriteAllText(AppDomain.CurrentDomain.BaseDirectory & "config.txt", Replace(YuanPeiZhi, "defaultfontsize=16", "defaultfontsize=22"))
        Dim host = Start()
        Try
            Assert.Equal(AppDomain.CurrentDomain.BaseDirectory, DataDir)
            Assert.Equal(22, DefaultFontSize)
            ' The stylesheet must hold the size on its own line, between the property name and the
            ' closing brace.
            Assert.Contains("font-size:" & Environment.NewLine & "22" & Environment.NewLine & ";}", YangShiText())
            Assert.Contains("插件启动", IO.File.ReadAllText(DataDir & "Log.txt"))
        Finally
            GuanBi(host)
            ' The restore runs in Finally, so an edited config does not leak into later tests even
            ' when an assertion fails.
            HuanYuan()
        End Try
    End Sub

    <Fact>
    Sub GongNengQu_AnNiuHeFuXuanKuang()
        ' With DelNoneChinese=0 in the file, checkbox1 must load unchecked. checkbox2 is
        ' untouched, so it keeps its stock checked state.
        IO.File.WriteAllText(AppDomain.CurrentDomain.BaseDirectory & "config.txt", Replace(YuanPeiZhi, "DelNoneChinese=1", "DelNoneChinese=0"))
        Dim host = Start()
        Try
            For Each id In {"btnShowInfo", "btnCloseInfo", "btnExample", "btnReadme", "btnAboutme", "btnUpFontSize", "btnDownFontSize"}
                Assert.IsType(Of Button)(host.RibbonControls(id))
            Next
            Assert.False(CType(host.RibbonControls("checkbox1"), CheckBox).Checked)
            Assert.True(CType(host.RibbonControls("checkbox2"), CheckBox).Checked)
        Finally
            GuanBi(host)
            HuanYuan()
        End Try
    End Sub

    <Fact>
    Sub ShowInfo_DaKaiChuangGe_ZaiDianBuChongKai()
        Dim host = Start()
        Try
            Dian(host, "btnShowInfo")
            Assert.True(Ctp.Visible)
            Assert.Equal(Microsoft.Office.Core.MsoCTPDockPosition.msoCTPDockPositionRight, Ctp.DockPosition)
            ' This uses integer division, so a host 1001 pixels wide expects a pane 500 wide.
            Assert.Equal(host.Width \ 2, Ctp.Width)
            Assert.True(ZiDian.Count >= 3000)
            Assert.True(ZiDian2.Count > 0)
            Dim first = Ctp
            Dian(host, "btnShowInfo")
            ' A second click while the pane is open must reuse the same pane object.
            Assert.Same(first, Ctp)
        Finally
            GuanBi(host)
        End Try
    End Sub

    <Fact>
    Sub CloseInfo_HeGuanBiAnNiu_QingKongZiDianHeLinShiYe()
        Dim host = Start()
        Try
            Dian(host, "btnShowInfo")
            XuanDing(host, "东风")
            Dim page As String = HtmlFileName
            ' A selection made while the pane is open writes a page file, and its path lands in
            ' HtmlFileName.
            Assert.True(IO.File.Exists(page))
            Dian(host, "btnCloseInfo")
            Assert.Null(Ctp)
            Assert.Equal(0, ZiDian.Count + ZiDian2.Count)
            ' Closing through the ribbon must empty both tables and delete the written page.
            Assert.False(IO.File.Exists(page))

            Dian(host, "btnShowInfo")
            ' The pane's own × button must do the same cleanup. Afterwards a selection writes no
            ' page, so XuanDing returns Nothing.
            DianGuanBiAnNiu(host)
            Assert.Null(Ctp)
            Assert.Equal(0, ZiDian.Count + ZiDian2.Count)
            Assert.Null(XuanDing(host, "东风"))
        Finally
            GuanBi(host)
        End Try
    End Sub

    <Fact>
    Sub FuXuanKuang_XiePeiZhi_ChongQiHouBuBian()
        Dim host = Start()
        Try
            CType(host.RibbonControls("checkbox1"), CheckBox).Checked = False
            CType(host.RibbonControls("checkbox2"), CheckBox).Checked = False
            ' Each Checked change is written to config.txt at once, and the restart below reads it
            ' back.
            Assert.Contains("DelNoneChinese=0", PeiZhi())
            Assert.Contains("SimpleTranTradition=0", PeiZhi())
            GuanBi(host)
            host = Start()
            Assert.False(CType(host.RibbonControls("checkbox1"), CheckBox).Checked)
            Assert.False(CType(host.RibbonControls("checkbox2"), CheckBox).Checked)
            CType(host.RibbonControls("checkbox1"), CheckBox).Checked = True
            Assert.Contains("DelNoneChinese=1", PeiZhi())
        Finally
            GuanBi(host)
            HuanYuan()
        End Try
    End Sub

    <Fact>
    Sub ZiHao_ChuangGeKaiShiGaiPeiZhiHeYangShi()
        Dim host = Start()
        Try
            Dian(host, "btnUpFontSize")
            ' Without an open pane, the size button leaves the config at its stock 16.
            Assert.Contains("defaultfontsize=16", PeiZhi())
            Dian(host, "btnShowInfo")
            Dian(host, "btnUpFontSize")
            ' With the pane open, each click moves the size by 2. It goes from 16 up to 18, then
            ' two clicks down reach 14, with config and stylesheet updated together.
            Assert.Contains("defaultfontsize=18", PeiZhi())
            Assert.Contains(Environment.NewLine & "18" & Environment.NewLine, YangShiText())
            Dian(host, "btnDownFontSize")
            Dian(host, "btnDownFontSize")
            Assert.Contains("defaultfontsize=14", PeiZhi())
            Assert.Contains(Environment.NewLine & "14" & Environment.NewLine, YangShiText())
        Finally
            GuanBi(host)
            HuanYuan()
        End Try
    End Sub

    <Fact>
    Sub Aboutme_MeiYouChuangGeShiDaKai()
        Dim host = Start()
        Try
            ' btnAboutme opens the pane when none exists, and the control in Uct is created with
            ' it.
            Dian(host, "btnAboutme")
            Assert.True(Ctp.Visible)
            Assert.NotNull(Uct)
            '用窗格自己的关闭按钮关掉后，再点“打开查询”要重开
            DianGuanBiAnNiu(host)
            Assert.Null(Ctp)
            Dian(host, "btnShowInfo")
            Assert.True(Ctp.Visible)
        Finally
            GuanBi(host)
        End Try
    End Sub

    <Fact>
    Sub GuanChuangKou_XieZaiChaJian()
        Dim host = Start()
        Try
            Dian(host, "btnShowInfo")
            Dim pane = Uct
            ' Closing the host window must dispose the pane's control without btnCloseInfo being
            ' clicked.
            host.Close()
            Assert.True(pane.IsDisposed)
        Finally
            ' GuanBi is skipped here, so the shared fields are reset by hand to keep later tests
            ' from seeing a disposed pane.
            Ctp = Nothing
            Uct = Nothing
        End Try
    End Sub
End Class
