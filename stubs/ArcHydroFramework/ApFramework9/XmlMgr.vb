' Stand-in for the ApFramework9 library's XML manager (outside library of the same family): it
' holds the configuration document that the program manager loads and answers node look-ups by
' path (XPath relative to the document) over it.
Imports MSXML2

Namespace ApFramework9

    Partial Public Class ApXmlMgr

        Private ReadOnly m_doc As New DOMDocument

        ''' <summary>The configuration document.</summary>
        Public ReadOnly Property XmlDoc As DOMDocument
            Get
                Return m_doc
            End Get
        End Property

        ''' <summary>The first node at the path (from startNode, else from the document), or Nothing.</summary>
        Public Function GetNodeByName(ByVal sPath As String, Optional ByVal startNode As IXMLDOMNode = Nothing) As IXMLDOMNode
            Try
                If String.IsNullOrEmpty(sPath) Then Return Nothing
                Dim from As IXMLDOMNode = If(startNode, CType(m_doc, IXMLDOMNode))
                Return from.selectSingleNode(sPath.TrimEnd("/"c))
            Catch ex As System.Xml.XPath.XPathException
                Return Nothing
            End Try
        End Function

        ''' <summary>The attribute's value, or sDefault ("" when none is given) when it is absent.</summary>
        Public Function GetAttributeValue(ByVal node As IXMLDOMNode, ByVal sName As String, Optional ByVal sDefault As Object = Nothing) As String
            Dim el As IXMLDOMElement = TryCast(node, IXMLDOMElement)
            If el IsNot Nothing Then
                Dim v As Object = el.getAttribute(sName)
                If v IsNot Nothing Then Return CStr(v)
            End If
            If sDefault Is Nothing Then Return ""
            Return CStr(sDefault)
        End Function

        ''' <summary>The first child matching a name (which may carry a [@attr='value'] condition).</summary>
        Public Function GetChildNodeByName(ByVal node As IXMLDOMNode, ByVal sName As String, Optional ByVal bIgnoreCase As Boolean = True) As IXMLDOMNode
            If node Is Nothing OrElse String.IsNullOrEmpty(sName) Then Return Nothing
            Try
                Dim found As IXMLDOMNode = node.selectSingleNode(sName)
                If found IsNot Nothing OrElse Not bIgnoreCase OrElse sName.Contains("[") Then Return found
                For Each child As IXMLDOMNode In node.childNodes
                    If String.Equals(child.nodeName, sName, StringComparison.OrdinalIgnoreCase) Then Return child
                Next
            Catch ex As System.Xml.XPath.XPathException
            End Try
            Return Nothing
        End Function

        Public Function GetChildNodesByName(ByVal node As IXMLDOMNode, ByVal sName As String) As IXMLDOMNodeList
            If node Is Nothing Then Return Nothing
            Return node.selectNodes(sName)
        End Function

        ''' <summary>The path of element names from the root to the node, e.g. ROOT/HydroConfig/ApSettings.</summary>
        Public Function GetFullPath(ByVal node As IXMLDOMNode) As String
            Dim parts As New List(Of String)
            Do While node IsNot Nothing AndAlso node.nodeType = tagDOMNodeType.NODE_ELEMENT
                parts.Insert(0, node.nodeName)
                node = node.parentNode
            Loop
            Return String.Join("/", parts)
        End Function

        Public Function CreateNode(ByVal sName As String, Optional ByVal sText As Object = Nothing, _
                                   Optional ByVal nodeType As tagDOMNodeType = tagDOMNodeType.NODE_ELEMENT, _
                                   Optional ByVal namespaceURI As Object = Nothing) As IXMLDOMNode
            Dim n As IXMLDOMNode = m_doc.createNode(nodeType, sName, If(namespaceURI Is Nothing, "", CStr(namespaceURI)))
            If sText IsNot Nothing Then n.text = CStr(sText)
            Return n
        End Function

        ''' <summary>Puts the node under the parent; with bReplace a child of the same name is replaced.</summary>
        Public Function InsertNodeUnder(ByVal parent As IXMLDOMNode, ByVal node As IXMLDOMNode, Optional ByVal bReplace As Boolean = True) As IXMLDOMNode
            If parent Is Nothing OrElse node Is Nothing Then Return Nothing
            If bReplace Then
                Dim old As IXMLDOMNode = GetChildNodeByName(parent, node.nodeName, False)
                If old IsNot Nothing Then parent.removeChild(old)
            End If
            Return parent.appendChild(node)
        End Function
    End Class

End Namespace
