' 替身：Office 共享库 (Microsoft.Office.Core) 与 VSTO 运行时中插件用到的类型，只含插件调用的成员。
Namespace Microsoft.Office.Core

    Public Interface IRibbonExtensibility
        Function GetCustomUI(ByVal RibbonID As String) As String
    End Interface

    ''' <summary>
    ''' Empty here, unlike Office's IRibbonUI, which has Invalidate and InvalidateControl.
    ''' </summary>
    Public Interface IRibbonUI
    End Interface

    Public Interface IRibbonControl
        ReadOnly Property Id As String
    End Interface

    Public Enum MsoCTPDockPosition
        msoCTPDockPositionLeft = 0
        msoCTPDockPositionTop = 1
        msoCTPDockPositionRight = 2
        msoCTPDockPositionBottom = 3
        msoCTPDockPositionFloating = 4
    End Enum

End Namespace

Namespace Microsoft.VisualStudio.Tools.Applications.Runtime

    ''' <summary>宿主按此标记找到插件的入口类。</summary>
    <AttributeUsage(AttributeTargets.Class)>
    Public NotInheritable Class StartupObjectAttribute
        Inherits Attribute

        Public ReadOnly Property Order As Integer

        Public Sub New(ByVal order As Integer)
            Me.Order = order
        End Sub
    End Class

End Namespace
