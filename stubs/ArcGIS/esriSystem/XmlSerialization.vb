' Stand-in for the host's XML persistence (ESRI.ArcGIS.esriSystem XMLStream, XMLWriter,
' XMLReader, XMLSerializer, XMLFlags). Host objects have no XML form in the stand-in, so writing
' or reading an object fails.
Namespace ESRI.ArcGIS.esriSystem

    Partial Public Interface IXMLStream
        Sub SaveToFile(ByVal path As String)
        Function SaveToString() As String
        Sub LoadFromFile(ByVal path As String)
    End Interface

    Partial Public Interface IXMLWriter
        Sub WriteTo(ByVal outputStream As Object)
    End Interface

    Partial Public Interface IXMLReader
        Sub ReadFrom(ByVal inputStream As Object)
    End Interface

    Partial Public Interface IXMLFlags
        Sub SetFlag(ByVal flag As String, ByVal value As Boolean)
    End Interface

    Partial Public Interface IXMLSerializer
        Sub WriteObject(ByVal writer As IXMLWriter, ByVal env As Object, ByVal flags As IXMLFlags, ByVal elementName As String, ByVal elementNamespace As String, ByVal obj As Object)
        Function ReadObject(ByVal reader As IXMLReader, ByVal env As Object, ByVal flags As IXMLFlags) As Object
    End Interface

    Partial Public Class XMLStream
        Implements IXMLStream

        Private m_text As String = ""

        Public Sub SaveToFile(ByVal path As String) Implements IXMLStream.SaveToFile
            IO.File.WriteAllText(path, m_text)
        End Sub

        Public Function SaveToString() As String Implements IXMLStream.SaveToString
            Return m_text
        End Function

        Public Sub LoadFromFile(ByVal path As String) Implements IXMLStream.LoadFromFile
            m_text = IO.File.ReadAllText(path)
        End Sub
    End Class

    Partial Public Class XMLWriter
        Implements IXMLWriter

        ''' <summary>
        ''' Ignores the stream, unlike ArcObjects, whose XMLWriter writes into it.
        ''' </summary>
        Public Sub WriteTo(ByVal outputStream As Object) Implements IXMLWriter.WriteTo
        End Sub
    End Class

    Partial Public Class XMLReader
        Implements IXMLReader

        ''' <summary>
        ''' Ignores the stream, unlike ArcObjects, whose XMLReader reads from it.
        ''' </summary>
        Public Sub ReadFrom(ByVal inputStream As Object) Implements IXMLReader.ReadFrom
        End Sub
    End Class

    Partial Public Class XMLFlags
        Implements IXMLFlags

        Private ReadOnly m_flags As New Dictionary(Of String, Boolean)(StringComparer.OrdinalIgnoreCase)

        Public Sub SetFlag(ByVal flag As String, ByVal value As Boolean) Implements IXMLFlags.SetFlag
            m_flags(flag) = value
        End Sub
    End Class

    Partial Public Class XMLSerializer
        Implements IXMLSerializer

        ''' <summary>
        ''' Always throws, unlike ArcObjects, which writes the object as XML; ReadObject likewise
        ''' throws instead of reading one back.
        ''' </summary>
        Public Sub WriteObject(ByVal writer As IXMLWriter, ByVal env As Object, ByVal flags As IXMLFlags, ByVal elementName As String, ByVal elementNamespace As String, ByVal obj As Object) Implements IXMLSerializer.WriteObject
            Throw New NotImplementedException()
        End Sub

        Public Function ReadObject(ByVal reader As IXMLReader, ByVal env As Object, ByVal flags As IXMLFlags) As Object Implements IXMLSerializer.ReadObject
            Throw New NotImplementedException()
        End Function
    End Class

End Namespace
