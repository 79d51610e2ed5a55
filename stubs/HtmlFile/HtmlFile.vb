' Stand-in for Internet Explorer's MSHTML document (ProgId "htmlfile"), which can't be had
' without Windows and COM. It parses the written HTML with HtmlAgilityPack and serves the
' members of the project's mshtml interfaces that MyParagraph.ChangeAsHTML and MyRun use.
Imports System.Runtime.InteropServices
Imports HtmlAgilityPack

''' <summary>
''' The document: clear, write and getElementsByTagName.
''' </summary>
<ComVisible(True), ProgId("htmlfile")>
Public Class HtmlFileDocument
    Implements mshtml.HTMLDocument

    Private source As String = ""

    Public Sub clear() Implements mshtml.IHTMLDocument2.clear
        source = ""
    End Sub

    Public Sub write(ParamArray psarray As Object()) Implements mshtml.IHTMLDocument2.write
        For Each part As Object In psarray
            source &= CStr(part)
        Next
    End Sub

    Public Function getElementsByTagName(v As String) As mshtml.IHTMLElementCollection Implements mshtml.IHTMLDocument3.getElementsByTagName
        Dim document As New HtmlDocument()
        document.LoadHtml(source)
        ' Each call parses the written text afresh, so a change made through a returned element
        ' (id, innerText) never reaches the source or a later call; MSHTML's elements are live
        ' nodes of one document.
        Return New HtmlFileElementCollection(document.DocumentNode.Descendants(v.ToLowerInvariant()))
    End Function

End Class

''' <summary>
''' A list of elements: length, item by index, For Each.
''' </summary>
Public Class HtmlFileElementCollection
    Implements mshtml.IHTMLElementCollection

    Private elements As List(Of mshtml.IHTMLElement)

    Sub New(nodes As IEnumerable(Of HtmlNode))
        elements = nodes.Select(Function(node) CType(New HtmlFileElement(node), mshtml.IHTMLElement)).ToList()
    End Sub

    Public Property length As Integer Implements mshtml.IHTMLElementCollection.length
        Get
            Return elements.Count
        End Get
        Set(value As Integer)
        End Set
    End Property

    Public Function GetEnumerator() As IEnumerator Implements mshtml.IHTMLElementCollection.GetEnumerator, IEnumerable.GetEnumerator
        Return elements.GetEnumerator()
    End Function

    ''' <summary>
    ''' The element at the index given as name; Nothing past the end.
    ''' </summary>
    Public Function item(Optional name As Object = Nothing, Optional index As Object = Nothing) As Object Implements mshtml.IHTMLElementCollection.item
        ' Only a position passed as name is handled, and index is ignored; MSHTML's item also
        ' takes an id or name string and returns the matching element.
        Dim position As Integer = CInt(name)
        If position < 0 OrElse position >= elements.Count Then
            Return Nothing
        End If
        Return elements(position)
    End Function

End Class

''' <summary>
''' An element: id, tagName in upper case, innerText, style and all its descendant elements.
''' </summary>
Public Class HtmlFileElement
    Implements mshtml.IHTMLElement

    Private node As HtmlNode
    Private elementStyle As HtmlFileStyle

    Sub New(parNode As HtmlNode)
        node = parNode
        elementStyle = New HtmlFileStyle(node.GetAttributeValue("style", CStr(Nothing)))
    End Sub

    Public Property id As String Implements mshtml.IHTMLElement.id
        Get
            Return node.GetAttributeValue("id", CStr(Nothing))
        End Get
        Set(value As String)
            node.SetAttributeValue("id", value)
        End Set
    End Property

    Public ReadOnly Property tagName As String Implements mshtml.IHTMLElement.tagName
        Get
            Return node.Name.ToUpperInvariant()
        End Get
    End Property

    Public ReadOnly Property style As mshtml.IHTMLStyle Implements mshtml.IHTMLElement.style
        Get
            Return elementStyle
        End Get
    End Property

    Public Property innerText As String Implements mshtml.IHTMLElement.innerText
        Get
            Return HtmlEntity.DeEntitize(node.InnerText)
        End Get
        Set(value As String)
            node.InnerHtml = HtmlDocument.HtmlEncode(value)
        End Set
    End Property

    Public ReadOnly Property all As Object Implements mshtml.IHTMLElement.all
        Get
            Return New HtmlFileElementCollection(node.Descendants().Where(Function(child) child.NodeType = HtmlNodeType.Element))
        End Get
    End Property

End Class

''' <summary>
''' An element's inline style, read from its style attribute; a property is Nothing where the
''' attribute doesn't give it.
''' </summary>
Public Class HtmlFileStyle
    Implements mshtml.IHTMLStyle

    Public Property fontFamily As String Implements mshtml.IHTMLStyle.fontFamily
    Public Property fontStyle As String Implements mshtml.IHTMLStyle.fontStyle
    Public Property fontWeight As String Implements mshtml.IHTMLStyle.fontWeight
    Public Property fontSize As Object Implements mshtml.IHTMLStyle.fontSize
    Public Property color As Object Implements mshtml.IHTMLStyle.color
    Public Property textDecoration As String Implements mshtml.IHTMLStyle.textDecoration
    Public Property textAlign As String Implements mshtml.IHTMLStyle.textAlign
    Public Property paddingTop As Object Implements mshtml.IHTMLStyle.paddingTop
    Public Property paddingBottom As Object Implements mshtml.IHTMLStyle.paddingBottom
    Public Property cssText As String Implements mshtml.IHTMLStyle.cssText

    ''' <summary>
    ''' Setting these properties changes only this object and never the element's style attribute,
    ''' whereas MSHTML's style writes back to the element.
    ''' </summary>
    Sub New(parStyleAttribute As String)
        cssText = parStyleAttribute
        If parStyleAttribute Is Nothing Then Exit Sub

        Dim declarations As New Dictionary(Of String, String)
        For Each declaration As String In HtmlEntity.DeEntitize(parStyleAttribute).Split(";"c)
            Dim colon As Integer = declaration.IndexOf(":"c)
            If colon > 0 Then
                declarations(declaration.Substring(0, colon).Trim().ToLowerInvariant()) = declaration.Substring(colon + 1).Trim()
            End If
        Next

        fontFamily = GetValue(declarations, "font-family")
        fontStyle = GetValue(declarations, "font-style")
        fontWeight = GetValue(declarations, "font-weight")
        fontSize = GetValue(declarations, "font-size")
        color = GetValue(declarations, "color")
        textDecoration = GetValue(declarations, "text-decoration")
        textAlign = GetValue(declarations, "text-align")
        paddingTop = GetValue(declarations, "padding-top")
        paddingBottom = GetValue(declarations, "padding-bottom")
    End Sub

    Private Shared Function GetValue(parDeclarations As Dictionary(Of String, String), parName As String) As String
        Dim value As String = Nothing
        parDeclarations.TryGetValue(parName, value)
        Return value
    End Function

End Class
