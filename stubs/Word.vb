' 替身：Word 对象模型 (Microsoft.Office.Interop.Word) 中插件用到的部分。
' 文档就是宿主窗口 WordHost 的编辑区；位置按 Word 的方式计数，每段以段落标记 Chr(13) 结尾。
Imports DocumentFormat.OpenXml.Packaging

Namespace Microsoft.Office.Interop.Word

    Public Class Application
        Friend ReadOnly Host As WordHost

        Public Event WindowSelectionChange(ByVal Sel As Selection)

        Friend Sub New(ByVal host As WordHost)
            Me.Host = host
        End Sub

        Public ReadOnly Property ActiveWindow As Window
            Get
                Return New Window(Host)
            End Get
        End Property

        Public ReadOnly Property Documents As Documents
            Get
                Return New Documents(Host)
            End Get
        End Property

        Friend Sub OnSelectionChange(ByVal text As String)
            RaiseEvent WindowSelectionChange(New Selection(text))
        End Sub
    End Class

    Public Class Window
        Private ReadOnly host As WordHost

        Friend Sub New(ByVal host As WordHost)
            Me.host = host
        End Sub

        ''' <summary>
        ''' The host form's width in pixels, whereas Word reports Window.Width in points.
        ''' </summary>
        Public ReadOnly Property Width As Integer
            Get
                Return host.Width
            End Get
        End Property
    End Class

    Public Class Documents
        Private ReadOnly host As WordHost

        Friend Sub New(ByVal host As WordHost)
            Me.host = host
        End Sub

        ''' <summary>读出 .docx 的各段文字，显示在编辑区。</summary>
        Public Function Open(ByVal FileName As String) As Document
            ' Keeps only each paragraph's plain text, whereas Word would load the formatting as
            ' well.
            Dim paragraphs As New List(Of String)
            Using doc = WordprocessingDocument.Open(FileName, False)
                For Each p In doc.MainDocumentPart.Document.Body.Descendants(Of DocumentFormat.OpenXml.Wordprocessing.Paragraph)()
                    paragraphs.Add(p.InnerText)
                Next
            End Using
            host.ShowDocument(String.Join(vbCr, paragraphs) & vbCr)
            Return New Document(host)
        End Function
    End Class

    Public Class Document
        Private ReadOnly host As WordHost

        Friend Sub New(ByVal host As WordHost)
            Me.host = host
        End Sub

        Public ReadOnly Property Paragraphs As Paragraphs
            Get
                Return New Paragraphs(host)
            End Get
        End Property

        Public Function Range(ByVal Start As Integer, ByVal [End] As Integer) As Microsoft.Office.Interop.Word.Range
            Return New Microsoft.Office.Interop.Word.Range(host, Start, [End])
        End Function
    End Class

    Public Class Paragraphs
        Private ReadOnly host As WordHost

        Friend Sub New(ByVal host As WordHost)
            Me.host = host
        End Sub

        ''' <summary>第 index 段（从 1 数起），其范围含段落标记。</summary>
        Default Public ReadOnly Property Item(ByVal index As Integer) As Paragraph
            Get
                Dim text As String = host.DocumentText
                Dim start As Integer = 0
                For i As Integer = 1 To index - 1
                    start = text.IndexOf(vbCr, start) + 1
                    If start = 0 Then Throw New ArgumentOutOfRangeException(NameOf(index))
                Next
                Dim mark As Integer = text.IndexOf(vbCr, start)
                If mark < 0 Then mark = text.Length - 1
                Return New Paragraph(New Range(host, start, mark + 1))
            End Get
        End Property
    End Class

    Public Class Paragraph
        Public ReadOnly Property Range As Range

        Friend Sub New(ByVal range As Range)
            Me.Range = range
        End Sub
    End Class

    Public Class Range
        Private ReadOnly host As WordHost

        Public ReadOnly Property Start As Integer
        Public ReadOnly Property [End] As Integer

        Friend Sub New(ByVal host As WordHost, ByVal start As Integer, ByVal [end] As Integer)
            Me.host = host
            Me.Start = start
            Me.End = [end]
        End Sub

        Public ReadOnly Property Text As String
            Get
                Return host.DocumentText.Substring(Start, [End] - Start)
            End Get
        End Property

        Public Sub [Select]()
            host.SelectRange(Start, [End])
        End Sub
    End Class

    ''' <summary>
    ''' Only a snapshot of the selected text, whereas Word's Selection follows the live selection
    ''' and has Range, Start, End and editing members.
    ''' </summary>
    Public Class Selection
        Public ReadOnly Property Text As String

        Friend Sub New(ByVal text As String)
            Me.Text = text
        End Sub
    End Class

End Namespace
