' Stand-in for MSXML2 (over System.Xml): the node members the groundwater part calls besides the
' common ones.
Imports System.Xml

Namespace MSXML2

    Partial Public Interface IXMLDOMNode
        ReadOnly Property firstChild As IXMLDOMNode
        Function insertBefore(ByVal newChild As IXMLDOMNode, ByVal refChild As Object) As IXMLDOMNode
    End Interface

    Partial Public Class DOMNodeClass
        Public ReadOnly Property firstChild As IXMLDOMNode Implements IXMLDOMNode.firstChild
            Get
                Return Wrap(Node.FirstChild)
            End Get
        End Property

        ''' <summary>Inserts the node before refChild, or at the end when refChild is no node.</summary>
        Public Function insertBefore(ByVal newChild As IXMLDOMNode, ByVal refChild As Object) As IXMLDOMNode Implements IXMLDOMNode.insertBefore
            Dim child As XmlNode = Unwrap(newChild)
            Dim doc As XmlDocument = If(TypeOf Node Is XmlDocument, CType(Node, XmlDocument), Node.OwnerDocument)
            If child.OwnerDocument IsNot doc Then child = doc.ImportNode(child, True)
            Return Wrap(Node.InsertBefore(child, If(TypeOf refChild Is IXMLDOMNode, Unwrap(CType(refChild, IXMLDOMNode)), Nothing)))
        End Function
    End Class

End Namespace
