''' <summary>
''' 查询窗格的控件，WebBrowser1 铺满整个窗格，显示 html 页面。
''' </summary>
Public Class uctInfo
    Inherits UserControl

    Friend WebBrowser1 As New WebBrowser With {.Dock = DockStyle.Fill}

    Public Sub New()
        Controls.Add(WebBrowser1)
    End Sub
End Class
