' Stand-in for MSXML2 (over System.Xml): the node members the groundwater part calls.
Namespace MSXML2

    Partial Public Interface IXMLDOMNode
        ReadOnly Property firstChild As IXMLDOMNode
        Function selectSingleNode(ByVal queryString As String) As IXMLDOMNode
        Function cloneNode(ByVal deep As Boolean) As IXMLDOMNode
        Function insertBefore(ByVal newChild As IXMLDOMNode, ByVal refChild As Object) As IXMLDOMNode
    End Interface

    Partial Public Interface IXMLDOMDocument
        Inherits IXMLDOMNode
    End Interface

End Namespace
