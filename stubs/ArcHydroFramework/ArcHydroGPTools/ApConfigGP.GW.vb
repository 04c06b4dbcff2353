' Stand-in for ESRI.APWR.ArcHydroGPTools.ApConfigGP as the groundwater part calls it: the base of
' its configuration class and the shared helpers that read layers from a configuration document
' into geoprocessing parameters and values.
Imports System.Collections
Imports ApFramework9
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports MSXML2

Namespace ESRI.APWR.ArcHydroGPTools

    Partial Public Class ApConfigGP

        Protected ReadOnly m_application As IApplication
        Protected ReadOnly m_configFileName As String
        Protected ReadOnly m_createLog As Boolean
        Protected ReadOnly m_logFileHeader As String

        Public Sub New(ByVal pApp As IApplication)
            Me.New(pApp, "", True, "Ap")
        End Sub

        Public Sub New(ByVal pApp As IApplication, ByVal configFileName As String, ByVal createLog As Boolean, ByVal logFileHeader As String)
            m_application = pApp
            m_configFileName = configFileName
            m_createLog = createLog
            m_logFileHeader = logFileHeader
        End Sub

        ''' <summary>A new element of that name, appended as the parent's last child.</summary>
        Public Shared Function CreateAndInsertNode(ByVal parent As IXMLDOMNode, ByVal name As String) As IXMLDOMNode
            Dim node As System.Xml.XmlNode = MSXML2.DOMNodeClass.Unwrap(parent)
            Dim doc As System.Xml.XmlDocument = If(TypeOf node Is System.Xml.XmlDocument, CType(node, System.Xml.XmlDocument), node.OwnerDocument)
            Return MSXML2.DOMNodeClass.Wrap(node.AppendChild(doc.CreateElement(name)))
        End Function

        ''' <summary>
        ''' The layer a configuration describes under a tag: the project's own (ROOT/config/MapViews/
        ''' project/Layers) first, else the configuration's (ROOT/config/Layers); its dataset name is
        ''' handed back. Nothing (and "") when neither describes the tag.
        ''' </summary>
        Public Shared Function GetApLayer(ByRef workMgr As ApProgWorkMgr, ByVal configNode As String, ByVal projectName As String, ByVal tagName As String, ByRef datasetName As String) As ApLayer
            Dim layer As ApLayer = Nothing
            If workMgr IsNot Nothing AndAlso Not String.IsNullOrEmpty(configNode) Then
                Dim sLayers As String = workMgr.GetResString(ApKeyConstants.LAYERSNODE)
                Dim sConfig As String = workMgr.GetResString(ApKeyConstants.ROOTNODE) & "/" & configNode
                Dim paths As New List(Of String)
                If Not String.IsNullOrEmpty(projectName) Then
                    paths.Add(sConfig & "/" & workMgr.GetResString(ApKeyConstants.MAPVIEWS) & "/" & ApProgWorkMgr.ElementName(projectName) & "/" & sLayers)
                End If
                paths.Add(sConfig & "/" & sLayers)
                For Each sPath As String In paths
                    Dim node As IXMLDOMNode = workMgr.pXMLMgr.GetNodeByName(sPath)
                    If node IsNot Nothing Then layer = workMgr.GetApLayers(node).GetApLayerByTagName(tagName)
                    If layer IsNot Nothing Then Exit For
                Next
            End If
            datasetName = If(layer Is Nothing, "", layer.Name)
            Return layer
        End Function

        ''' <summary>The value naming a configured layer's dataset (datasetName when given, else the
        ''' layer's name) in the data type of the layer.</summary>
        Public Shared Function GPValueFromApLayer(ByVal datasetName As String, ByVal layer As ApLayer, ByVal direction As esriGPParameterDirection) As IGPValue
            Dim sName As String = datasetName
            If String.IsNullOrEmpty(sName) AndAlso layer IsNot Nothing Then sName = layer.Name
            Return DataTypeOf(layer).CreateValue(If(sName, ""))
        End Function

        ''' <summary>A tool parameter for a configured layer: a table view for a table, a feature layer
        ''' for a feature class, a raster layer for a raster, holding the layer's dataset.</summary>
        Public Shared Function GetGPParameterFromApLayer(ByVal datasetName As String, ByVal layer As ApLayer, ByVal paramName As String, ByVal direction As esriGPParameterDirection, ByVal paramType As esriGPParameterType) As IGPParameterEdit3
            Dim param As New GPParameterClass()
            param.Name = paramName
            param.DisplayName = paramName
            param.Direction = direction
            param.ParameterType = paramType
            param.DataType = DataTypeOf(layer)
            param.Value = GPValueFromApLayer(datasetName, layer, direction)
            Return param
        End Function

        ''' <summary>The data type of a layer's values: its layer type 1 is a feature class, 2 a
        ''' raster; any other (a configured table) is a table.</summary>
        Private Shared Function DataTypeOf(ByVal layer As ApLayer) As IGPDataType
            If layer IsNot Nothing AndAlso layer.LayerType = ApLayerType.apVector Then Return New GPFeatureLayerTypeClass()
            If layer IsNot Nothing AndAlso layer.LayerType = ApLayerType.RasterLayer Then Return New GPRasterLayerTypeClass()
            Return New GPTableViewTypeClass()
        End Function

        Public Shared Function GetApLayersByGPValueCollection(ByRef workMgr As ApProgWorkMgr, ByVal configNode As String, ByVal projectName As String, ByVal layers As ApLayers, ByVal values As Hashtable, ByRef message As String) As ApLayers
            Throw New NotImplementedException()
        End Function
    End Class

End Namespace
