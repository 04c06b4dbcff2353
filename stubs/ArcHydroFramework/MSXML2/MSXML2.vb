' Stand-in for the MSXML2 COM library (XML DOM), built over System.Xml: each MSXML2 node is a thin
' wrapper of one System.Xml node, so the same node always answers as the same object.
Imports System.Runtime.CompilerServices
Imports System.Xml

Namespace MSXML2

    Public Enum tagDOMNodeType
        NODE_INVALID = 0
        NODE_ELEMENT = 1
        NODE_ATTRIBUTE = 2
        NODE_TEXT = 3
        NODE_CDATA_SECTION = 4
        NODE_ENTITY_REFERENCE = 5
        NODE_ENTITY = 6
        NODE_PROCESSING_INSTRUCTION = 7
        NODE_COMMENT = 8
        NODE_DOCUMENT = 9
        NODE_DOCUMENT_TYPE = 10
        NODE_DOCUMENT_FRAGMENT = 11
        NODE_NOTATION = 12
    End Enum

    Partial Public Interface IXMLDOMNode
        ReadOnly Property nodeName As String
        ReadOnly Property nodeType As tagDOMNodeType
        ReadOnly Property childNodes As IXMLDOMNodeList
        ReadOnly Property parentNode As IXMLDOMNode
        ReadOnly Property attributes As IXMLDOMNamedNodeMap
        Property text As String
        ReadOnly Property xml As String
        Function appendChild(ByVal newChild As IXMLDOMNode) As IXMLDOMNode
        Function removeChild(ByVal childNode As IXMLDOMNode) As IXMLDOMNode
        Function cloneNode(ByVal deep As Boolean) As IXMLDOMNode
        Function selectSingleNode(ByVal queryString As String) As IXMLDOMNode
        Function selectNodes(ByVal queryString As String) As IXMLDOMNodeList
    End Interface

    Partial Public Interface IXMLDOMElement
        Inherits IXMLDOMNode
        ReadOnly Property tagName As String
        Function getAttribute(ByVal name As String) As Object
        Sub setAttribute(ByVal name As String, ByVal value As Object)
    End Interface

    Partial Public Interface IXMLDOMAttribute
        Inherits IXMLDOMNode
        ReadOnly Property name As String
        Property value As Object
    End Interface

    Partial Public Interface IXMLDOMNodeList
        Inherits IEnumerable
        ReadOnly Property length As Integer
        ReadOnly Property item(ByVal index As Integer) As IXMLDOMNode
        Function nextNode() As IXMLDOMNode
        Sub reset()
    End Interface

    Partial Public Interface IXMLDOMNamedNodeMap
        Inherits IEnumerable
        ReadOnly Property length As Integer
        ReadOnly Property item(ByVal index As Integer) As IXMLDOMNode
        Function getNamedItem(ByVal name As String) As IXMLDOMNode
    End Interface

    Partial Public Interface IXMLDOMDocument
        Inherits IXMLDOMNode
        Property async As Boolean
        Property resolveExternals As Boolean
        ReadOnly Property documentElement As IXMLDOMElement
        Function loadXML(ByVal bstrXML As String) As Boolean
        Function load(ByVal xmlSource As Object) As Boolean
        Sub save(ByVal destination As Object)
        Function createElement(ByVal tagName As String) As IXMLDOMElement
        Function createNode(ByVal type As Object, ByVal name As String, ByVal namespaceURI As String) As IXMLDOMNode
    End Interface

    ''' <summary>A node: the wrapper of one System.Xml node.</summary>
    Partial Public Class DOMNodeClass
        Implements IXMLDOMNode

        Private Shared ReadOnly Wrappers As New ConditionalWeakTable(Of XmlNode, DOMNodeClass)
        Friend ReadOnly Node As XmlNode

        Protected Sub New(ByVal node As XmlNode)
            Me.Node = node
            SyncLock Wrappers
                Wrappers.Remove(node)
                Wrappers.Add(node, Me)
            End SyncLock
        End Sub

        ''' <summary>The wrapper of a System.Xml node (one per node), or Nothing.</summary>
        Public Shared Function Wrap(ByVal node As XmlNode) As IXMLDOMNode
            If node Is Nothing Then Return Nothing
            Dim w As DOMNodeClass = Nothing
            SyncLock Wrappers
                If Wrappers.TryGetValue(node, w) Then Return w
            End SyncLock
            Return Create(node)
        End Function

        Private Shared Function Create(ByVal n As XmlNode) As DOMNodeClass
            If TypeOf n Is XmlDocument Then Return New DOMDocument(CType(n, XmlDocument))
            If TypeOf n Is XmlElement Then Return New DOMElementClass(n)
            If TypeOf n Is XmlAttribute Then Return New DOMAttributeClass(n)
            Return New DOMNodeClass(n)
        End Function

        ''' <summary>The System.Xml node behind an MSXML2 node.</summary>
        Public Shared Function Unwrap(ByVal node As IXMLDOMNode) As XmlNode
            If node Is Nothing Then Return Nothing
            Return CType(node, DOMNodeClass).Node
        End Function

        Public ReadOnly Property nodeName As String Implements IXMLDOMNode.nodeName
            Get
                Return Node.Name
            End Get
        End Property

        ''' <summary>
        ''' Values 1 to 12 match System.Xml's node types, but an XML declaration gives 17 here,
        ''' which is no tagDOMNodeType member, where MSXML reports it as
        ''' NODE_PROCESSING_INSTRUCTION.
        ''' </summary>
        Public ReadOnly Property nodeType As tagDOMNodeType Implements IXMLDOMNode.nodeType
            Get
                Return CType(CInt(Node.NodeType), tagDOMNodeType)
            End Get
        End Property

        Public ReadOnly Property childNodes As IXMLDOMNodeList Implements IXMLDOMNode.childNodes
            Get
                Return New DOMNodeListClass(Node.ChildNodes)
            End Get
        End Property

        Public ReadOnly Property parentNode As IXMLDOMNode Implements IXMLDOMNode.parentNode
            Get
                Return Wrap(Node.ParentNode)
            End Get
        End Property

        Public ReadOnly Property attributes As IXMLDOMNamedNodeMap Implements IXMLDOMNode.attributes
            Get
                If Node.Attributes Is Nothing Then Return Nothing
                Return New DOMNamedNodeMapClass(Node.Attributes)
            End Get
        End Property

        Public Property text As String Implements IXMLDOMNode.text
            Get
                Return Node.InnerText
            End Get
            Set(ByVal value As String)
                Node.InnerText = value
            End Set
        End Property

        Public ReadOnly Property xml As String Implements IXMLDOMNode.xml
            Get
                Return Node.OuterXml
            End Get
        End Property

        Public Function appendChild(ByVal newChild As IXMLDOMNode) As IXMLDOMNode Implements IXMLDOMNode.appendChild
            Dim child As XmlNode = Unwrap(newChild)
            Dim doc As XmlDocument = If(TypeOf Node Is XmlDocument, CType(Node, XmlDocument), Node.OwnerDocument)
            If child.OwnerDocument IsNot doc Then child = doc.ImportNode(child, True)
            Return Wrap(Node.AppendChild(child))
        End Function

        Public Function removeChild(ByVal childNode As IXMLDOMNode) As IXMLDOMNode Implements IXMLDOMNode.removeChild
            Return Wrap(Node.RemoveChild(Unwrap(childNode)))
        End Function

        Public Function cloneNode(ByVal deep As Boolean) As IXMLDOMNode Implements IXMLDOMNode.cloneNode
            Return Wrap(Node.CloneNode(deep))
        End Function

        Public Function selectSingleNode(ByVal queryString As String) As IXMLDOMNode Implements IXMLDOMNode.selectSingleNode
            Return Wrap(Node.SelectSingleNode(queryString))
        End Function

        Public Function selectNodes(ByVal queryString As String) As IXMLDOMNodeList Implements IXMLDOMNode.selectNodes
            Return New DOMNodeListClass(Node.SelectNodes(queryString))
        End Function
    End Class

    Partial Public Class DOMElementClass
        Inherits DOMNodeClass
        Implements IXMLDOMElement

        Friend Sub New(ByVal node As XmlNode)
            MyBase.New(node)
        End Sub

        Public ReadOnly Property tagName As String Implements IXMLDOMElement.tagName
            Get
                Return Node.Name
            End Get
        End Property

        ''' <summary>The attribute's value, or Nothing (null) when the element has no such attribute.</summary>
        Public Function getAttribute(ByVal name As String) As Object Implements IXMLDOMElement.getAttribute
            Dim a As XmlAttribute = CType(Node, XmlElement).GetAttributeNode(name)
            If a Is Nothing Then Return Nothing
            Return a.Value
        End Function

        Public Sub setAttribute(ByVal name As String, ByVal value As Object) Implements IXMLDOMElement.setAttribute
            CType(Node, XmlElement).SetAttribute(name, CStr(value))
        End Sub
    End Class

    Partial Public Class DOMAttributeClass
        Inherits DOMNodeClass
        Implements IXMLDOMAttribute

        Friend Sub New(ByVal node As XmlNode)
            MyBase.New(node)
        End Sub

        Public ReadOnly Property name As String Implements IXMLDOMAttribute.name
            Get
                Return Node.Name
            End Get
        End Property

        Public Property value As Object Implements IXMLDOMAttribute.value
            Get
                Return Node.Value
            End Get
            Set(ByVal v As Object)
                Node.Value = CStr(v)
            End Set
        End Property
    End Class

    ''' <summary>A live node list with the MSXML cursor (nextNode / reset).</summary>
    Partial Public Class DOMNodeListClass
        Implements IXMLDOMNodeList

        Private ReadOnly m_list As XmlNodeList
        Private m_pos As Integer

        Public Sub New(ByVal list As XmlNodeList)
            m_list = list
        End Sub

        Public ReadOnly Property length As Integer Implements IXMLDOMNodeList.length
            Get
                Return m_list.Count
            End Get
        End Property

        Public ReadOnly Property item(ByVal index As Integer) As IXMLDOMNode Implements IXMLDOMNodeList.item
            Get
                If index < 0 OrElse index >= m_list.Count Then Return Nothing
                Return DOMNodeClass.Wrap(m_list(index))
            End Get
        End Property

        Public Function nextNode() As IXMLDOMNode Implements IXMLDOMNodeList.nextNode
            If m_pos >= m_list.Count Then Return Nothing
            m_pos += 1
            Return DOMNodeClass.Wrap(m_list(m_pos - 1))
        End Function

        Public Sub reset() Implements IXMLDOMNodeList.reset
            m_pos = 0
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return m_list.Cast(Of XmlNode)().Select(Function(n) DOMNodeClass.Wrap(n)).ToList().GetEnumerator()
        End Function
    End Class

    Partial Public Class DOMNamedNodeMapClass
        Implements IXMLDOMNamedNodeMap

        Private ReadOnly m_map As XmlAttributeCollection

        Public Sub New(ByVal map As XmlAttributeCollection)
            m_map = map
        End Sub

        Public ReadOnly Property length As Integer Implements IXMLDOMNamedNodeMap.length
            Get
                Return m_map.Count
            End Get
        End Property

        Public ReadOnly Property item(ByVal index As Integer) As IXMLDOMNode Implements IXMLDOMNamedNodeMap.item
            Get
                If index < 0 OrElse index >= m_map.Count Then Return Nothing
                Return DOMNodeClass.Wrap(m_map(index))
            End Get
        End Property

        Public Function getNamedItem(ByVal name As String) As IXMLDOMNode Implements IXMLDOMNamedNodeMap.getNamedItem
            Return DOMNodeClass.Wrap(m_map(name))
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return m_map.Cast(Of XmlNode)().Select(Function(n) DOMNodeClass.Wrap(n)).ToList().GetEnumerator()
        End Function
    End Class

    Partial Public Class DOMDocument
        Inherits DOMNodeClass
        Implements IXMLDOMDocument

        Public Sub New()
            Me.New(New XmlDocument())
        End Sub

        Friend Sub New(ByVal doc As XmlDocument)
            MyBase.New(doc)
        End Sub

        Public ReadOnly Property Document As XmlDocument
            Get
                Return CType(Node, XmlDocument)
            End Get
        End Property

        ''' <summary>
        ''' Both are only stored and never read: load always finishes before it returns. MSXML's
        ''' async starts True, so its load can return before loading ends; here it starts False.
        ''' </summary>
        Public Property async As Boolean Implements IXMLDOMDocument.async
        Public Property resolveExternals As Boolean Implements IXMLDOMDocument.resolveExternals

        Public ReadOnly Property documentElement As IXMLDOMElement Implements IXMLDOMDocument.documentElement
            Get
                Return CType(Wrap(Document.DocumentElement), IXMLDOMElement)
            End Get
        End Property

        ''' <summary>Parses the text; False (document left empty) when it is no well-formed XML.</summary>
        Public Function loadXML(ByVal bstrXML As String) As Boolean Implements IXMLDOMDocument.loadXML
            Try
                Document.LoadXml(bstrXML)
                Return True
            Catch ex As XmlException
                Document.RemoveAll()
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Only a file path or URL works, because the source goes through CStr. MSXML's load also
        ''' takes a stream or a byte array.
        ''' </summary>
        Public Function load(ByVal xmlSource As Object) As Boolean Implements IXMLDOMDocument.load
            Try
                Document.Load(CStr(xmlSource))
                Return True
            Catch ex As Exception
                Document.RemoveAll()
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Only a file name works, because the destination goes through CStr. MSXML's save can also
        ''' write into another DOM document or a stream.
        ''' </summary>
        Public Sub save(ByVal destination As Object) Implements IXMLDOMDocument.save
            Document.Save(CStr(destination))
        End Sub

        Public Function createElement(ByVal tagName As String) As IXMLDOMElement Implements IXMLDOMDocument.createElement
            Return CType(Wrap(Document.CreateElement(tagName)), IXMLDOMElement)
        End Function

        ''' <summary>
        ''' The type must be a number, because it goes through CInt, so a name such as "element"
        ''' throws here. MSXML's createNode takes either the number or the node type's name.
        ''' </summary>
        Public Function createNode(ByVal type As Object, ByVal name As String, ByVal namespaceURI As String) As IXMLDOMNode Implements IXMLDOMDocument.createNode
            Return Wrap(Document.CreateNode(CType(CInt(type), XmlNodeType), name, namespaceURI))
        End Function
    End Class

End Namespace
