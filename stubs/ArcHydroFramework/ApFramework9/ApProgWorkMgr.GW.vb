' Stand-in for ApFramework9's configuration manager as the groundwater part calls it: the work
' manager that loads an Arc Hydro configuration document, its XML manager, and the layer and
' field descriptions read from it.
Imports MSXML2

Namespace ApFramework9

    ''' <summary>How a configured field must exist (one spelling per caller).</summary>
    Public Enum fieldExistsType
        mayExist = 0
        mustExist = 1
    End Enum

    Partial Public Interface ApXmlMgr
        ReadOnly Property DOMDoc As IXMLDOMDocument
        Sub SaveNode2File(ByRef fileName As String, ByRef nodeName As String)
    End Interface

    Partial Public Interface ApProgWorkMgr
        ReadOnly Property pXMLMgr As ApXmlMgr
        Function LoadXml(ByRef xmlFile As String) As String
        Function GetFunctionParam(ByRef configNode As String, ByRef functionName As String, ByRef paramName As String, ByVal defaultValue As String) As String
        Sub SetRasterLocation(ByVal configNode As String, ByVal rasterWorkspace As String, ByVal projectName As String)
        Sub SetVectorLocation(ByVal configNode As String, ByVal vectorWorkspace As String, ByVal projectName As String)
    End Interface

    Public Class ApProgWorkMgrClass
        Implements ApProgWorkMgr

        Public ReadOnly Property pXMLMgr As ApXmlMgr Implements ApProgWorkMgr.pXMLMgr
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        Public Function LoadXml(ByRef xmlFile As String) As String Implements ApProgWorkMgr.LoadXml
            Throw New NotImplementedException()
        End Function

        Public Function GetFunctionParam(ByRef configNode As String, ByRef functionName As String, ByRef paramName As String, ByVal defaultValue As String) As String Implements ApProgWorkMgr.GetFunctionParam
            Throw New NotImplementedException()
        End Function

        Public Sub SetRasterLocation(ByVal configNode As String, ByVal rasterWorkspace As String, ByVal projectName As String) Implements ApProgWorkMgr.SetRasterLocation
            Throw New NotImplementedException()
        End Sub

        Public Sub SetVectorLocation(ByVal configNode As String, ByVal vectorWorkspace As String, ByVal projectName As String) Implements ApProgWorkMgr.SetVectorLocation
            Throw New NotImplementedException()
        End Sub
    End Class

    Partial Public Interface ApField
        Property TagName As String
        Property MustExist As Short
    End Interface

    Public Class ApFieldClass
        Implements ApField
        Public Property TagName As String = "" Implements ApField.TagName
        Public Property MustExist As Short Implements ApField.MustExist
    End Class

    Partial Public Interface ApFields
        Sub Add(ByRef field As ApField, ByRef key As String)
    End Interface

    Public Class ApFieldsClass
        Implements ApFields
        Public ReadOnly Items As New List(Of KeyValuePair(Of String, ApField))
        Public Sub Add(ByRef field As ApField, ByRef key As String) Implements ApFields.Add
            Items.Add(New KeyValuePair(Of String, ApField)(key, field))
        End Sub
    End Class

    Partial Public Interface ApLayer
        Property TagName As String
        Property ForInput As Boolean
        Property Fields As ApFields
    End Interface

    Public Class ApLayerClass
        Implements ApLayer
        Public Property TagName As String = "" Implements ApLayer.TagName
        Public Property ForInput As Boolean = True Implements ApLayer.ForInput
        Public Property Fields As ApFields = New ApFieldsClass() Implements ApLayer.Fields
    End Class

    Partial Public Interface ApLayers
        Sub Add(ByRef layer As ApLayer, ByRef key As String)
    End Interface

    Public Class ApLayersClass
        Implements ApLayers
        Public ReadOnly Items As New List(Of KeyValuePair(Of String, ApLayer))
        Public Sub Add(ByRef layer As ApLayer, ByRef key As String) Implements ApLayers.Add
            Items.Add(New KeyValuePair(Of String, ApLayer)(key, layer))
        End Sub
    End Class

End Namespace
