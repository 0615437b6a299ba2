' Runs the ribbon callbacks: it supplies the ribbon XML, opens and tears down a right-docked task
' pane that hosts a uctInfo browser, keeps two check box settings and changes the result font
' size. The pane lives in the shared Ctp and Uct. ShowInfo and Aboutme build a pane only while Ctp
' is Nothing, and CloseInfo disposes both and resets them, so CloseInfo must run before a new pane
' can be built. Each check box writes its setting to a shared variable and through WriteConfig,
' and GetCheckboxPressed reads the same variable back.
Imports Microsoft.Office.Core
Imports System.Reflection
Imports Office = Microsoft.Office.Core
Imports Word = Microsoft.Office.Interop.Word

<System.Runtime.InteropServices.ComVisible(True)>
Public Class Ribbon1
    Implements Office.IRibbonExtensibility

    Private ribbon As Office.IRibbonUI

    Public Function GetCustomUI(ByVal ribbonID As String) As String Implements IRibbonExtensibility.GetCustomUI
        ' Office asks for the ribbon markup here; it is the embedded resource that GetResourceText
        ' matches case-insensitively, or Nothing if no resource has that name.
        Return GetResourceText("Poem.Ribbon1.xml")
    End Function

    Sub ShowInfo(ByVal control As Office.IRibbonControl)
        Dim NgramFlag As Boolean = ReadTxtFromResources("ngram.txt")
        Dim PsyFlag As Boolean = ReadTxtFromResources("psy.txt")
        ' Both resource checks must pass and no pane may exist, so a second click while the pane
        ' is open does nothing, not even a new navigation.
        If PsyFlag And NgramFlag And Ctp Is Nothing Then
            Uct = New uctInfo()
            Ctp = Globals.ThisAddIn.CustomTaskPanes.Add(Uct, AppName)
            With Ctp
                ' The pane takes half the active window's width, so a window 1200 wide gives a
                ' pane 600 wide.
                .Width = Globals.ThisAddIn.Application.ActiveWindow.Width / 2
                .DockPosition = MsoCTPDockPosition.msoCTPDockPositionRight
                .Visible = True
            End With
            '绑定价值面板动作
            AddHandler Ctp.VisibleChanged, AddressOf CustomTaskPane_VisibleChanged
            Uct.WebBrowser1.Navigate(DataDir & "html/tutorial.html")
            Trace.WriteLine(DateTime.Now & "打开查询窗口")
        End If
    End Sub

    Sub CloseInfo(ByVal control As Office.IRibbonControl)

        ' The browser is disposed, then its control, then the pane; resetting Ctp to Nothing lets
        ' ShowInfo or Aboutme build a fresh pane and stops the selection lookup and the font
        ' buttons.
        If Ctp IsNot Nothing Then
            Uct.WebBrowser1.Dispose()
            Uct.Dispose()
            Uct = Nothing
            Ctp.Dispose()
            Ctp = Nothing
        End If


        ' The collections and temporary files are cleared even when no pane was open, so a second
        ' CloseInfo only repeats the cleanup.
        If ZiDian.Count > 0 Then
            ZiDian.Clear()
        End If

        If ZiDian2.Count > 0 Then
            ZiDian2.Clear()
        End If
        Call DeleteTempFile()
        Trace.WriteLine(DateTime.Now & "关闭查询窗口")
    End Sub

    Sub DeleteTempFile()
        ' HtmlFileName lies in html\temp under Documents, so every file in that folder is deleted,
        ' not only the current page; while HtmlFileName is Nothing the folder is Nothing, Exists
        ' returns False and nothing is removed.
        Dim folder As String = IO.Path.GetDirectoryName(HtmlFileName)
        Try
            '检查临时文件夹是否存在
            If IO.Directory.Exists(folder) Then
                '列出文件夹中的所有文件
                Dim files As String() = IO.Directory.GetFiles(folder)
                '遍历所有文件并删除它们
                For Each file As String In files
                    IO.File.Delete(file)
                Next
            End If
        Catch ex As Exception
            ' A failing delete ends the loop, so the remaining files stay until the next call.
            Trace.WriteLine("无法删除临时文件html/temp")
        End Try
        Trace.WriteLine(DateTime.Now & "删除temp临时文件")
    End Sub

    Sub onCheckBox1Change(ByVal Control As Microsoft.Office.Core.IRibbonControl, ByVal pressed As System.Boolean)
        ' The setting is stored as the string "1" or "0", both in memory and in the config, which
        ' is the form GetCheckboxPressed compares against.
        If pressed = True Then
            DelNoneChinese = "1"
            Call WriteConfig("DelNoneChinese", "1")
        Else
            DelNoneChinese = "0"
            Call WriteConfig("DelNoneChinese", "0")
        End If
    End Sub

    Sub onCheckBox2Change(ByVal Control As Microsoft.Office.Core.IRibbonControl, ByVal pressed As System.Boolean)
        If pressed = True Then
            SimpleTranTradition = "1"
            Call WriteConfig("SimpleTranTradition", "1")
        Else
            SimpleTranTradition = "0"
            Call WriteConfig("SimpleTranTradition", "0")
        End If
    End Sub

    Public Function GetCheckboxPressed(ByVal control As Microsoft.Office.Core.IRibbonControl) As Boolean
        ' checkbox1 reports DelNoneChinese and checkbox2 reports SimpleTranTradition; any other id
        ' reports unchecked.
        If control.Id = "checkbox1" Then
            If DelNoneChinese = "1" Then
                Return True
            Else
                Return False
            End If
        End If
        If control.Id = "checkbox2" Then
            If SimpleTranTradition = "1" Then
                Return True
            Else
                Return False
            End If
        End If

        Return False
    End Function

    Sub Readme(ByVal control As Office.IRibbonControl)
        Dim MyWord As Word.Application = Globals.ThisAddIn.Application
        Dim Docfile As String = DataDir & "使用说明.docx"
        With MyWord.Documents
            With .Open(FileName:=Docfile)

            End With
        End With
        MyWord = Nothing
    End Sub

    Sub Example(ByVal control As Office.IRibbonControl)
        ' Any open pane is closed first; otherwise ShowInfo would find Ctp set and would not build
        ' a pane for the sample.
        CloseInfo(Nothing)
        Dim MyWord As Word.Application = Globals.ThisAddIn.Application
        Dim Docfile As String = DataDir & "示例诗.docx"
        Dim MyDoc As Word.Document
        With MyWord.Documents
            MyDoc = .Open(FileName:=Docfile)
        End With

        Call ShowInfo(Nothing)
        ' Word numbers paragraphs from 1, so this selects paragraphs 14 through 21 inclusive, and
        ' the sample needs at least 21 paragraphs; the selection reaches ThisAddIn's selection
        ' handler while the new pane exists.
        Dim MyRng As Word.Range = MyDoc.Paragraphs(14).Range
        Dim rng2 As Word.Range = MyDoc.Paragraphs(21).Range
        With MyDoc.Range(MyRng.Start, rng2.End)
            .Select()
        End With
        MyDoc = Nothing
        MyWord = Nothing

    End Sub

    Sub Aboutme(ByVal control As Office.IRibbonControl)
        Dim NgramFlag As Boolean = ReadTxtFromResources("ngram.txt")
        Dim PsyFlag As Boolean = ReadTxtFromResources("psy.txt")
        ' Unlike ShowInfo, an open pane is reused, and the about page loads whenever Uct exists.
        If PsyFlag And NgramFlag And Ctp Is Nothing Then
            Uct = New uctInfo()
            Ctp = Globals.ThisAddIn.CustomTaskPanes.Add(Uct, AppName)
            With Ctp
                .Width = Globals.ThisAddIn.Application.ActiveWindow.Width / 2
                .DockPosition = MsoCTPDockPosition.msoCTPDockPositionRight
                .Visible = True
            End With
            AddHandler Ctp.VisibleChanged, AddressOf CustomTaskPane_VisibleChanged
        End If
        If Uct IsNot Nothing Then Uct.WebBrowser1.Navigate(DataDir & "html/aboutMe.html")
    End Sub
    Sub UpFontSize(ByVal control As Office.IRibbonControl)
        If Ctp IsNot Nothing Then
            ' Settings are reloaded first, so a stored size of 16 becomes 18, is saved, goes into
            ' the stylesheet through WriteCSS, and then the page at HtmlFileName reloads.
            Call ReadConfig()
            DefaultFontSize = DefaultFontSize + 2
            Call WriteConfig("defaultfontsize", DefaultFontSize)
            Call WriteCSS()
            Uct.WebBrowser1.Navigate(HtmlFileName)
        End If
    End Sub

    Sub DownFontSize(ByVal control As Office.IRibbonControl)
        If Ctp IsNot Nothing Then
            Call ReadConfig()
            ' These are the same steps as UpFontSize with 2 subtracted; nothing limits how small
            ' the value gets.
            DefaultFontSize = DefaultFontSize - 2
            Call WriteConfig("defaultfontsize", DefaultFontSize)
            Call WriteCSS()
            Uct.WebBrowser1.Navigate(HtmlFileName)
        End If
    End Sub

    ''' <summary>
    ''' Hiding the pane, for instance with its close button, runs the full CloseInfo teardown
    ''' instead of keeping the pane for reuse.
    ''' </summary>
    Private Sub CustomTaskPane_VisibleChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' 检查TaskPane是否隐藏
        If Not Ctp.Visible Then
            Call CloseInfo(Nothing)
        End If
    End Sub
    ' 回调函数，用于加载Ribbon并将Ribbon对象保存到ribbon变量中
    Public Sub Ribbon_Load(ByVal ribbonUI As Office.IRibbonUI)
        ribbon = ribbonUI
    End Sub

    Private Shared Function GetResourceText(ByVal resourceName As String) As String
        Dim asm As Assembly = Assembly.GetExecutingAssembly()
        Dim resourceNames() As String = asm.GetManifestResourceNames()
        For i As Integer = 0 To resourceNames.Length - 1
            ' Manifest names carry the default namespace, which is why the caller passes
            ' Poem.Ribbon1.xml; the comparison ignores case and the first match is read whole.
            If String.Compare(resourceName, resourceNames(i), _
                 StringComparison.OrdinalIgnoreCase) = 0 Then
                Using resourceReader As IO.StreamReader = _
                        New IO.StreamReader(asm.GetManifestResourceStream( _
                        resourceNames(i)))
                    If resourceReader IsNot Nothing Then
                        Return resourceReader.ReadToEnd()
                    End If
                End Using
            End If
        Next
        Return Nothing
    End Function
End Class
