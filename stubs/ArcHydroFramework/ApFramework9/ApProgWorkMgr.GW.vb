' Stand-in for ApFramework9 as the groundwater part calls it besides the common members: the XML
' manager's document and the saving of one configuration node to a file.
Imports MSXML2

Namespace ApFramework9

    Partial Public Class ApXmlMgr
        Public ReadOnly Property DOMDoc As IXMLDOMDocument
            Get
                Return m_doc
            End Get
        End Property

        ''' <summary>Writes the configuration node under a root of the document's root name to the file.</summary>
        Public Sub SaveNode2File(ByRef fileName As String, ByRef nodeName As String)
            Dim root As IXMLDOMElement = m_doc.documentElement
            Dim out As New DOMDocument
            out.loadXML("<" & root.nodeName & ">" & root.selectSingleNode(nodeName).xml & "</" & root.nodeName & ">")
            out.save(If(IO.Path.DirectorySeparatorChar = "/"c, fileName.Replace("\"c, "/"c), fileName))
        End Sub
    End Class

End Namespace
