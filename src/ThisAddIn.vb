' Hosts the add-in inside Word. The constructor stores the factory; Initialize binds Application,
' publishes this instance in Globals and creates the task pane and smart tag collections;
' FinishInitialization raises Startup. Startup sets DataDir, loads settings, writes the stylesheet
' and attaches Log.txt to Trace. While a task pane exists, each selection change sends the
' selected text to LookUpDic, and OnShutdown disposes both collections before the base class shuts
' down.
Imports Word = Microsoft.Office.Interop.Word
Imports System.Windows.Forms

''' <summary>
''' StartupObject marks this class as the add-in's entry point, and the permission attribute demands
''' full trust for its code.
''' </summary>
<Microsoft.VisualStudio.Tools.Applications.Runtime.StartupObject(0),
 System.Security.Permissions.PermissionSet(System.Security.Permissions.SecurityAction.Demand, Name:="FullTrust")>
Public NotInheritable Class ThisAddIn
    Inherits Microsoft.Office.Tools.AddInBase

    ''' <summary>
    ''' It is declared WithEvents so that WindowSelectionChange can be handled; Startup points it at
    ''' the same Application object that Initialize binds.
    ''' </summary>
    Public WithEvents wordApp As Word.Application

    Public MyWord As Word.Application

    ''' <summary>
    ''' Ribbon1 adds its pane here through Globals.ThisAddIn; InitializeControls creates the
    ''' collection and OnShutdown disposes it.
    ''' </summary>
    Friend WithEvents CustomTaskPanes As Microsoft.Office.Tools.CustomTaskPaneCollection

    Friend WithEvents VstoSmartTags As Microsoft.Office.Tools.SmartTagCollection

    <System.CodeDom.Compiler.GeneratedCode("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "17.0.0.0")>
    Friend WithEvents Application As Word.Application

    Private Sub ThisAddIn_Startup() Handles Me.Startup

        Try
            ' Initialize has already set Me.Application and Globals.ThisAddIn, so both can be read
            ' here.
            wordApp = Me.Application

            MyWord = Globals.ThisAddIn.Application
            ' DataDir is the add-in's base folder; ShowInfo, Aboutme, Readme, Example and
            ' GetHeader build their file paths from it.
            DataDir = AppDomain.CurrentDomain.BaseDirectory
            Call ReadConfig()
            Call WriteCSS()
            ' The log listener is attached only after ReadConfig and WriteCSS, so a failure in
            ' either one is traced before Log.txt listens and shows up through the event log entry
            ' and the message box.
            Dim Logfile As String = DataDir & "Log.txt"
            Dim logListener As New TextWriterTraceListener(Logfile)
            Trace.Listeners.Add(logListener)
            ' AutoFlush writes each trace line to the file at once, so the log is complete even if
            ' the listener is never closed.
            Trace.AutoFlush = True
            Trace.WriteLine(DateTime.Now & "插件启动")
        Catch ex As Exception
            '异常处理逻辑
            Dim errorMessage = "插件加载错误: " & ex.Message
            '记录到Windows事件日志
            EventLog.WriteEntry("诗律检测插件", errorMessage, EventLogEntryType.Error)
            '或记录到文本文件
            Trace.WriteLine(DateTime.Now & errorMessage)
            '选择性地显示错误消息给用户
            MessageBox.Show(errorMessage, "错误", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

    End Sub

    Private Sub ThisAddIn_Shutdown() Handles Me.Shutdown

    End Sub

    Protected Overrides Function CreateRibbonExtensibilityObject() As Microsoft.Office.Core.IRibbonExtensibility
        ' Office asks for this object when the add-in loads, which is how Ribbon1's callbacks get
        ' bound.
        Return New Ribbon1()
    End Function

    Private Sub wordApp_WindowSelectionChange(ByVal Sel As Word.Selection) Handles wordApp.WindowSelectionChange

        ' Flag is recomputed on every selection change, so the lookup runs only while a pane
        ' exists and stops as soon as CloseInfo sets Ctp to Nothing.
        If Ctp IsNot Nothing Then
            Flag = True
        Else
            Flag = False
        End If

        If Flag = True Then
            SelectionText = Sel.Text
            ' An empty selection skips the lookup; otherwise the whole selected text goes to
            ' LookUpDic, for Example's range all of paragraphs 14 to 21.
            If Not String.IsNullOrEmpty(SelectionText) Then
                LookUpDic(SelectionText)
            End If
        End If
        '查词器
    End Sub

    <DebuggerNonUserCode(),
     System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)>
    Public Sub New(ByVal factory As Microsoft.Office.Tools.Word.ApplicationFactory, ByVal serviceProvider As System.IServiceProvider)
        MyBase.New(factory, serviceProvider, "AddIn", "ThisAddIn")
        ' Globals.Factory must be set here because InitializeControls later uses it to create both
        ' collections.
        Globals.Factory = factory
    End Sub

    <DebuggerNonUserCode(),
     System.CodeDom.Compiler.GeneratedCode("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "17.0.0.0"),
     System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)>
    Protected Overrides Sub Initialize()
        MyBase.Initialize()
        Me.Application = Me.GetHostItem(Of Word.Application)(GetType(Word.Application), "Application")
        ' Publishing the instance lets Ribbon1 and Startup reach Application and CustomTaskPanes
        ' through Globals.ThisAddIn.
        Globals.ThisAddIn = Me
        Global.System.Windows.Forms.Application.EnableVisualStyles()
        Me.InitializeCachedData()
        Me.InitializeControls()
        Me.InitializeComponents()
        Me.InitializeData()
    End Sub

    <DebuggerNonUserCode(),
     System.CodeDom.Compiler.GeneratedCode("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "17.0.0.0"),
     System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)>
    Protected Overrides Sub FinishInitialization()
        ' OnStartup raises the Startup event that ThisAddIn_Startup handles.
        Me.OnStartup()
    End Sub

    <DebuggerNonUserCode(),
     System.CodeDom.Compiler.GeneratedCode("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "17.0.0.0"),
     System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)>
    Protected Overrides Sub InitializeDataBindings()
        ' BindToData is empty, so this pair of calls only opens and closes initialization of the
        ' add-in and its two collections.
        Me.BeginInitialization()
        Me.BindToData()
        Me.EndInitialization()
    End Sub

    <DebuggerNonUserCode(),
     System.CodeDom.Compiler.GeneratedCode("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "17.0.0.0"),
     System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)>
    Private Sub InitializeCachedData()
        ' Without a data host there is nothing to fill; with one, only an initialized cache is
        ' copied into this instance.
        If (Me.DataHost Is Nothing) Then
            Return
        End If
        If Me.DataHost.IsCacheInitialized Then
            Me.DataHost.FillCachedData(Me)
        End If
    End Sub

    <DebuggerNonUserCode(),
     System.CodeDom.Compiler.GeneratedCode("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "17.0.0.0"),
     System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)>
    Private Sub InitializeData()
    End Sub

    <DebuggerNonUserCode(),
     System.CodeDom.Compiler.GeneratedCode("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "17.0.0.0"),
     System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)>
    Private Sub BindToData()
    End Sub

    <DebuggerNonUserCode(),
     System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
    Private Sub StartCaching(ByVal MemberName As String)
        ' These helpers pass straight to DataHost and, unlike InitializeCachedData, do not check
        ' it for Nothing.
        Me.DataHost.StartCaching(Me, MemberName)
    End Sub

    <DebuggerNonUserCode(),
     System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
    Private Sub StopCaching(ByVal MemberName As String)
        Me.DataHost.StopCaching(Me, MemberName)
    End Sub

    <DebuggerNonUserCode(),
     System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
    Private Function IsCached(ByVal MemberName As String) As Boolean
        Return Me.DataHost.IsCached(Me, MemberName)
    End Function

    <DebuggerNonUserCode(),
     System.CodeDom.Compiler.GeneratedCode("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "17.0.0.0"),
     System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)>
    Private Sub BeginInitialization()
        Me.BeginInit()
        Me.CustomTaskPanes.BeginInit()
        Me.VstoSmartTags.BeginInit()
    End Sub

    <DebuggerNonUserCode(),
     System.CodeDom.Compiler.GeneratedCode("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "17.0.0.0"),
     System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)>
    Private Sub EndInitialization()
        Me.VstoSmartTags.EndInit()
        Me.CustomTaskPanes.EndInit()
        Me.EndInit()
    End Sub

    <DebuggerNonUserCode(),
     System.CodeDom.Compiler.GeneratedCode("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "17.0.0.0"),
     System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)>
    Private Sub InitializeControls()
        Me.CustomTaskPanes = Globals.Factory.CreateCustomTaskPaneCollection(Nothing, Nothing, "CustomTaskPanes", "CustomTaskPanes", Me)
        Me.VstoSmartTags = Globals.Factory.CreateSmartTagCollection(Nothing, Nothing, "VstoSmartTags", "VstoSmartTags", Me)
    End Sub

    <DebuggerNonUserCode(),
     System.CodeDom.Compiler.GeneratedCode("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "17.0.0.0"),
     System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)>
    Private Sub InitializeComponents()
    End Sub

    <DebuggerNonUserCode(),
     System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
    Private Function NeedsFill(ByVal MemberName As String) As Boolean
        Return Me.DataHost.NeedsFill(Me, MemberName)
    End Function

    <DebuggerNonUserCode(),
     System.CodeDom.Compiler.GeneratedCode("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "17.0.0.0"),
     System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)>
    Protected Overrides Sub OnShutdown()
        ' The collections are disposed in the reverse of their BeginInit order, before the base
        ' class shuts down.
        Me.VstoSmartTags.Dispose()
        Me.CustomTaskPanes.Dispose()
        MyBase.OnShutdown()
    End Sub

End Class
