' 替身：Word 宿主程序。一个窗口：上方是按插件 GetCustomUI 的 XML 生成的功能区，中间是可编辑的文档区，
' 右侧停靠可见的任务窗格。启动时像 VSTO 那样加载本程序目录下标有 StartupObject 的插件类，关窗时卸载它。
Imports System.Reflection
Imports System.Xml.Linq
Imports Microsoft.Office.Core

Public Class WordHost
    Inherits Form

    Public ReadOnly Application As Microsoft.Office.Interop.Word.Application
    Public ReadOnly AddIn As Microsoft.Office.Tools.AddInBase
    Public ReadOnly Ribbon As IRibbonExtensibility
    Public ReadOnly RibbonControls As New Dictionary(Of String, Control)
    Public ReadOnly DocumentBox As New RichTextBox With {.Dock = DockStyle.Fill, .HideSelection = False}
    Private quiet, pending As Boolean
    Private lastSelection As Drawing.Point

    ''' <summary>命令行给出 .docx 路径时，启动即打开它。</summary>
    <STAThread>
    Public Shared Sub Main(ByVal args As String())
        Dim host As New WordHost()
        If args.Length > 0 Then host.Application.Documents.Open(FileName:=IO.Path.GetFullPath(args(0)))
        System.Windows.Forms.Application.Run(host)
    End Sub

    Public Sub New()
        Text = "Word"
        Width = 1200
        Height = 800
        Application = New Microsoft.Office.Interop.Word.Application(Me)
        Controls.Add(DocumentBox)
        AddHandler DocumentBox.SelectionChanged, AddressOf DocumentBox_SelectionChanged
        AddHandler DocumentBox.MouseUp, AddressOf DocumentBox_SelectionChanged
        AddHandler DocumentBox.KeyUp, AddressOf DocumentBox_SelectionChanged
        AddIn = LoadAddIn()
        Ribbon = AddIn.Load()
        BuildRibbon()
        AddHandler FormClosed, Sub() AddIn.Unload()
    End Sub

    Private Function LoadAddIn() As Microsoft.Office.Tools.AddInBase
        ' Takes the first class marked StartupObject in any DLL of the program folder, whereas
        ' Office loads add-ins registered in the registry.
        For Each file In IO.Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory, "*.dll")
            Dim types As Type()
            Try
                types = Assembly.LoadFrom(file).GetTypes()
            Catch ex As Exception
                Continue For
            End Try
            For Each t In types
                If t.IsDefined(GetType(Microsoft.VisualStudio.Tools.Applications.Runtime.StartupObjectAttribute), False) Then
                    Dim factory As New Microsoft.Office.Tools.Word.ApplicationFactory(Application)
                    Return CType(Activator.CreateInstance(t, New Object() {factory, Nothing}), Microsoft.Office.Tools.AddInBase)
                End If
            Next
        Next
        Throw New InvalidOperationException("程序目录下没有插件")
    End Function

    ''' <summary>按钮调用 onAction；复选框显示 getPressed 的值，勾选变化时调用 onAction(control, pressed)。</summary>
    Private Sub BuildRibbon()
        Dim bar As New FlowLayoutPanel With {.Dock = DockStyle.Top, .AutoSize = True}
        Dim ui As XElement = XDocument.Parse(Ribbon.GetCustomUI("Microsoft.Word.Document")).Root
        For Each e In ui.Descendants()
            Dim control As New RibbonControl(CStr(e.Attribute("id")))
            Dim action As String = CStr(e.Attribute("onAction"))
            Select Case e.Name.LocalName
                Case "button"
                    Dim button As New Button With {.Text = CStr(e.Attribute("label")), .AutoSize = True}
                    AddHandler button.Click, Sub() CallBack(action, control)
                    RibbonControls(control.Id) = button
                Case "checkBox"
                    Dim box As New CheckBox With {.Text = CStr(e.Attribute("label")), .AutoSize = True}
                    box.Checked = CBool(CallBack(CStr(e.Attribute("getPressed")), control))
                    AddHandler box.CheckedChanged, Sub() CallBack(action, control, box.Checked)
                    RibbonControls(control.Id) = box
                ' Only buttons and check boxes are built, all in one flat row; tabs and groups are
                ' not drawn as Office would draw them.
                Case Else
                    Continue For
            End Select
            bar.Controls.Add(RibbonControls(control.Id))
        Next
        Controls.Add(bar)
        If ui.Attribute("onLoad") IsNot Nothing Then CallBack(CStr(ui.Attribute("onLoad")), New RibbonUI())
    End Sub

    ''' <summary>与 Office 一样，按名字在功能区对象上找回调。</summary>
    Private Function CallBack(ByVal name As String, ParamArray args As Object()) As Object
        Dim method = Ribbon.GetType().GetMethod(name, BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic)
        Return method.Invoke(Ribbon, args)
    End Function

    ''' <summary>Word 的文档文字：每段以 Chr(13) 结尾。</summary>
    Public ReadOnly Property DocumentText As String
        Get
            Return DocumentBox.Text.Replace(vbCrLf, vbCr).Replace(vbLf, vbCr)
        End Get
    End Property

    ''' <summary>鼠标或键盘改变选定后，在消息循环里读出最终的选定，变了才通知插件。</summary>
    Private Sub DocumentBox_SelectionChanged(ByVal sender As Object, ByVal e As EventArgs)
        If quiet Or pending Then Return
        pending = True
        BeginInvoke(New MethodInvoker(
            Sub()
                pending = False
                Dim selection As New Drawing.Point(DocumentBox.SelectionStart, DocumentBox.SelectionLength)
                If selection = lastSelection Then Return
                lastSelection = selection
                Application.OnSelectionChange(SelectedText())
            End Sub))
    End Sub

    Friend Sub ShowDocument(ByVal text As String)
        quiet = True
        DocumentBox.Text = text.Replace(vbCr, vbLf)
        quiet = False
    End Sub

    Friend Sub SelectRange(ByVal start As Integer, ByVal [end] As Integer)
        quiet = True
        DocumentBox.Select(start, [end] - start)
        lastSelection = New Drawing.Point(DocumentBox.SelectionStart, DocumentBox.SelectionLength)
        quiet = False
        Application.OnSelectionChange(SelectedText())
    End Sub

    ''' <summary>与 Word 一样，插入点给出它后面的一个字。</summary>
    Private Shadows Function SelectedText() As String
        Dim text As String = DocumentText
        Dim start As Integer = Math.Min(DocumentBox.SelectionStart, text.Length)
        Dim length As Integer = Math.Max(DocumentBox.SelectionLength, 1)
        Return text.Substring(start, Math.Min(length, text.Length - start))
    End Function

    Friend Sub ShowPane(ByVal frame As Control)
        Controls.Add(frame)
    End Sub

    Friend Sub HidePane(ByVal frame As Control)
        Controls.Remove(frame)
    End Sub

    Private Class RibbonControl
        Implements IRibbonControl

        Public ReadOnly Property Id As String Implements IRibbonControl.Id

        Public Sub New(ByVal id As String)
            Me.Id = id
        End Sub
    End Class

    Private Class RibbonUI
        Implements IRibbonUI
    End Class
End Class
