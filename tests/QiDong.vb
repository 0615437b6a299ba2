''' <summary>
''' 测试用：按宿主 WordHost 的启动顺序加载插件，像用户那样点功能区、选文字。
''' </summary>
Module QiDong

    ReadOnly YangShi As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "html", "mystyle.css")

    Function Start() As WordHost
        ' The html folder is created before the host loads, so the add-in can write the stylesheet
        ' during startup.
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(YangShi))
        Dim host As New WordHost()
        host.Show()
        Return host
    End Function

    Sub Dian(ByVal host As WordHost, ByVal id As String)
        CType(host.RibbonControls(id), Button).PerformClick()
    End Sub

    '点窗格自己的关闭按钮
    Sub DianGuanBiAnNiu(ByVal host As WordHost)
        ' The × button sits in a Panel inside a Panel on the host. Single throws unless exactly
        ' one such button exists.
        host.Controls.OfType(Of Panel)().SelectMany(Function(p) p.Controls.OfType(Of Panel)()).SelectMany(Function(p) p.Controls.OfType(Of Button)()).Single(Function(b) b.Text = "×").PerformClick()
    End Sub

    Sub GuanBi(ByVal host As WordHost)
        ' The pane is closed through btnCloseInfo first, so its cleanup runs before the window
        ' closes.
        If Ctp IsNot Nothing Then Dian(host, "btnCloseInfo")
        host.Close()
    End Sub

    '在文档区写入文字并全部选定，返回写出的页面，没有写页面时返回Nothing
    Function XuanDing(ByVal host As WordHost, ByVal text As String) As String
        host.DocumentBox.Text = text
        System.Windows.Forms.Application.DoEvents()
        ' HtmlFileName is cleared after the text change, so only a page written by this selection
        ' counts.
        HtmlFileName = Nothing
        host.DocumentBox.Select(0, text.Length)
        ' DoEvents lets the selection handlers run before HtmlFileName is checked.
        System.Windows.Forms.Application.DoEvents()
        If HtmlFileName Is Nothing Then Return Nothing
        Return IO.File.ReadAllText(HtmlFileName)
    End Function

    Function YangShiText() As String
        Return IO.File.ReadAllText(YangShi)
    End Function

    Function PeiZhi() As String
        Return IO.File.ReadAllText(DataDir & "config.txt")
    End Function
End Module
