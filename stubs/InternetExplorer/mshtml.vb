' Stand-in for Internet Explorer's HTML document model (mshtml), which is Windows only: the page is
' parsed with HtmlAgilityPack.
Namespace mshtml
  Public Interface IHTMLDocument3
    Function getElementsByTagName(ByVal v As String) As IEnumerable
  End Interface

  Public Interface IHTMLElement
    Function getAttribute(ByVal strAttributeName As String) As Object
  End Interface

  Public Interface IHTMLAnchorElement
    ReadOnly Property href() As String
  End Interface

  Public Class HTMLDocument
    Implements IHTMLDocument3
    Private mPage As New HtmlAgilityPack.HtmlDocument
    Private mUrl As Uri

    Public Sub New(ByVal html As String, ByVal url As String)
      mPage.LoadHtml(html)
      mUrl = New Uri(url)
    End Sub

    ''' <summary>
    ''' Unlike mshtml, which gives a live collection and treats "*" as every element, this stub
    ''' returns a fixed list and "*" matches no element.
    ''' </summary>
    Public Function getElementsByTagName(ByVal v As String) As IEnumerable Implements IHTMLDocument3.getElementsByTagName
      Dim elements As New ArrayList
      For Each node As HtmlAgilityPack.HtmlNode In mPage.DocumentNode.Descendants(v.ToLowerInvariant)
        If node.Name = "a" Then elements.Add(New HTMLAnchorElement(node, mUrl)) Else elements.Add(New HTMLElement(node))
      Next
      Return elements
    End Function
  End Class

  Public Class HTMLElement
    Implements IHTMLElement
    Private mNode As HtmlAgilityPack.HtmlNode

    Public Sub New(ByVal node As HtmlAgilityPack.HtmlNode)
      mNode = node
    End Sub

    ' The attribute's text with entities decoded, or Nothing where it is absent.
    Public Function getAttribute(ByVal strAttributeName As String) As Object Implements IHTMLElement.getAttribute
      Dim attribute As HtmlAgilityPack.HtmlAttribute = mNode.Attributes(strAttributeName)
      If attribute Is Nothing Then Return Nothing
      Return HtmlAgilityPack.HtmlEntity.DeEntitize(attribute.Value)
    End Function
  End Class

  Public Class HTMLAnchorElement
    Inherits HTMLElement
    Implements IHTMLAnchorElement
    Private mBase As Uri

    Public Sub New(ByVal node As HtmlAgilityPack.HtmlNode, ByVal base As Uri)
      MyBase.New(node)
      mBase = base
    End Sub

    ' Resolved against the page's address, as a browser gives it.
    Public ReadOnly Property href() As String Implements IHTMLAnchorElement.href
      Get
        Dim value As Object = getAttribute("href")
        If value Is Nothing Then Return Nothing
        Return New Uri(mBase, CStr(value)).AbsoluteUri
      End Get
    End Property
  End Class
End Namespace
