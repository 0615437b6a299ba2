''' <summary>
''' VSTO 在 ThisAddIn 旁生成的伴随类：插件对象和工厂。
''' </summary>
Friend NotInheritable Class Globals
    Friend Shared ThisAddIn As ThisAddIn
    Friend Shared Factory As Microsoft.Office.Tools.Word.ApplicationFactory
End Class
