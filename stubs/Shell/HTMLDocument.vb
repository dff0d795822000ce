' Stand-in for Internet Explorer's HTML object model (mshtml), which this machine lacks:
' only the members that YBKO calls, over a page parsed with HtmlAgilityPack.
Imports HtmlAgilityPack

Namespace mshtml

    Public Class HTMLDocument

        Private ReadOnly ie As SHDocVw.InternetExplorer
        Private ReadOnly root As HtmlNode

        Public Sub New(ByVal ie As SHDocVw.InternetExplorer, ByVal html As String)
            Me.ie = ie
            Dim page As New HtmlAgilityPack.HtmlDocument()
            page.LoadHtml(html)
            root = page.DocumentNode
        End Sub

        ' The elements of that tag in document order.
        Public Function getElementsByTagName(ByVal tag As String) As IHTMLElementCollection
            Dim elements As New IHTMLElementCollection
            For Each node As HtmlNode In root.Descendants(tag)
                elements.Add(New IHTMLElement(Me, node))
            Next
            Return elements
        End Function

        ' A link goes to its href; a submit input goes to its form's action (the last form
        ' that starts before it). Both are resolved against the page's URL.
        Friend Sub Click(ByVal node As HtmlNode)
            Dim target As String = Nothing
            If node.Name = "a" Then
                target = node.Attributes("href")?.Value
            ElseIf node.Name = "input" AndAlso node.GetAttributeValue("type", "") = "submit" Then
                For Each form As HtmlNode In root.Descendants("form")
                    If form.StreamPosition < node.StreamPosition Then target = form.Attributes("action")?.Value
                Next
            End If
            If target IsNot Nothing Then
                ie.Navigate(New Uri(New Uri(ie.LocationURL), target).ToString())
            End If
        End Sub

    End Class

    Public Class IHTMLElementCollection
        Inherits List(Of IHTMLElement)
    End Class

    Public Class IHTMLElement

        Private ReadOnly document As HTMLDocument
        Private ReadOnly node As HtmlNode

        Friend Sub New(ByVal document As HTMLDocument, ByVal node As HtmlNode)
            Me.document = document
            Me.node = node
        End Sub

        Public Function getAttribute(ByVal name As String) As Object
            Return node.Attributes(name)?.Value
        End Function

        ' The text between the start and end tag as written; Nothing when there is none.
        Public ReadOnly Property innerHTML As String
            Get
                If node.InnerHtml = "" Then Return Nothing
                Return node.InnerHtml
            End Get
        End Property

        Public Sub click()
            document.Click(node)
        End Sub

    End Class

End Namespace
