' 替身：VSTO 运行时 (Microsoft.Office.Tools) 中插件用到的类型，只含插件调用的成员。
' 任务窗格停靠在宿主窗口 WordHost 的右侧。
Imports Microsoft.Office.Core

Namespace Microsoft.Office.Tools

    ''' <summary>ThisAddIn 对 DataHost 调用的成员。本替身里没有文档缓存数据，DataHost 恒为 Nothing。</summary>
    Public Interface ICachedDataHost
        ReadOnly Property IsCacheInitialized As Boolean
        Sub FillCachedData(ByVal hostItem As Object)
        Sub StartCaching(ByVal hostItem As Object, ByVal memberName As String)
        Sub StopCaching(ByVal hostItem As Object, ByVal memberName As String)
        Function IsCached(ByVal hostItem As Object, ByVal memberName As String) As Boolean
        Function NeedsFill(ByVal hostItem As Object, ByVal memberName As String) As Boolean
    End Interface

    Public MustInherit Class AddInBase
        Private ReadOnly factory As Microsoft.Office.Tools.Word.ApplicationFactory

        Public Event Startup As EventHandler
        Public Event Shutdown As EventHandler

        Protected Sub New(ByVal factory As Microsoft.Office.Tools.Word.ApplicationFactory, ByVal serviceProvider As IServiceProvider, ByVal primaryCookie As String, ByVal identifier As String)
            Me.factory = factory
        End Sub

        Protected ReadOnly Property DataHost As ICachedDataHost
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Ignores type and primaryCookie and just casts the Word application, whereas VSTO
        ''' resolves the host item those arguments name.
        ''' </summary>
        Protected Function GetHostItem(Of T)(ByVal type As Type, ByVal primaryCookie As String) As T
            Return CType(CObj(factory.Application), T)
        End Function

        Protected Overridable Sub Initialize()
        End Sub

        Protected Overridable Sub FinishInitialization()
        End Sub

        Protected Overridable Sub InitializeDataBindings()
        End Sub

        Protected Overridable Sub OnStartup()
            RaiseEvent Startup(Me, EventArgs.Empty)
        End Sub

        Protected Overridable Sub OnShutdown()
            RaiseEvent Shutdown(Me, EventArgs.Empty)
        End Sub

        Protected Overridable Function CreateRibbonExtensibilityObject() As IRibbonExtensibility
            Return Nothing
        End Function

        Public Sub BeginInit()
        End Sub

        Public Sub EndInit()
        End Sub

        ' 宿主按 VSTO 的顺序加载与卸载插件。
        Friend Function Load() As IRibbonExtensibility
            Initialize()
            FinishInitialization()
            InitializeDataBindings()
            Return CreateRibbonExtensibilityObject()
        End Function

        Friend Sub Unload()
            OnShutdown()
        End Sub
    End Class

    Public Class CustomTaskPaneCollection
        Implements IDisposable

        Private ReadOnly host As WordHost
        Private ReadOnly panes As New List(Of CustomTaskPane)

        Friend Sub New(ByVal host As WordHost)
            Me.host = host
        End Sub

        Public Function Add(ByVal control As UserControl, ByVal title As String) As CustomTaskPane
            Dim pane As New CustomTaskPane(host, control, title)
            panes.Add(pane)
            Return pane
        End Function

        Public Sub BeginInit()
        End Sub

        Public Sub EndInit()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            For Each pane In panes
                pane.Dispose()
            Next
            panes.Clear()
        End Sub
    End Class

    ''' <summary>窗格框：标题、关闭按钮“×”和插件的控件。Visible 为 True 时按 Width 停靠在窗口右侧。</summary>
    Public Class CustomTaskPane
        Implements IDisposable

        Private ReadOnly host As WordHost
        Private ReadOnly frame As New Panel With {.Dock = DockStyle.Right}
        Private isVisible As Boolean

        ''' <summary>
        ''' Only stored: the frame always docks on the right, whereas VSTO moves the pane to the
        ''' chosen edge or floats it.
        ''' </summary>
        Public Property DockPosition As MsoCTPDockPosition
        Public Event VisibleChanged As EventHandler

        Friend Sub New(ByVal host As WordHost, ByVal control As UserControl, ByVal title As String)
            Me.host = host
            Dim bar As New Panel With {.Dock = DockStyle.Top, .Height = 24}
            Dim close As New Button With {.Text = "×", .Dock = DockStyle.Right, .Width = 24}
            AddHandler close.Click, Sub() Visible = False
            bar.Controls.Add(New Label With {.Text = title, .Dock = DockStyle.Fill})
            bar.Controls.Add(close)
            control.Dock = DockStyle.Fill
            frame.Controls.Add(control)
            frame.Controls.Add(bar)
        End Sub

        ''' <summary>
        ''' Set freely here, whereas VSTO throws when Width is set on a pane docked at the top or
        ''' bottom.
        ''' </summary>
        Public Property Width As Integer
            Get
                Return frame.Width
            End Get
            Set(ByVal value As Integer)
                frame.Width = value
            End Set
        End Property

        Public Property Visible As Boolean
            Get
                Return isVisible
            End Get
            Set(ByVal value As Boolean)
                If value = isVisible Then Return
                isVisible = value
                If value Then host.ShowPane(frame) Else host.HidePane(frame)
                RaiseEvent VisibleChanged(Me, EventArgs.Empty)
            End Set
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
            isVisible = False
            host.HidePane(frame)
            frame.Dispose()
        End Sub
    End Class

    ''' <summary>
    ''' Holds nothing, and Dispose does nothing, unlike VSTO's collection, which holds and manages
    ''' the add-in's smart tags.
    ''' </summary>
    Public Class SmartTagCollection
        Implements IDisposable

        Public Sub BeginInit()
        End Sub

        Public Sub EndInit()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace

Namespace Microsoft.Office.Tools.Word

    Public Class ApplicationFactory
        Friend ReadOnly Application As Microsoft.Office.Interop.Word.Application

        Friend Sub New(ByVal application As Microsoft.Office.Interop.Word.Application)
            Me.Application = application
        End Sub

        Public Function CreateCustomTaskPaneCollection(ByVal hostItemProvider As Object, ByVal runtimeCallback As Object, ByVal primaryCookie As String, ByVal identifier As String, ByVal container As Object) As CustomTaskPaneCollection
            Return New CustomTaskPaneCollection(Application.Host)
        End Function

        Public Function CreateSmartTagCollection(ByVal hostItemProvider As Object, ByVal runtimeCallback As Object, ByVal primaryCookie As String, ByVal identifier As String, ByVal container As Object) As SmartTagCollection
            Return New SmartTagCollection()
        End Function
    End Class

End Namespace
