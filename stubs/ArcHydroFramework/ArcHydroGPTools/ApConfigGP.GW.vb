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

        ''' <summary>
        ''' Resolves the requested layers in place: a tag's dataset is the value given for it (a
        ''' catalog path, or the name of a layer or table of the map), else the configured layer's
        ''' dataset; the layer takes the dataset's Name and TargetLocation (the path holding it), and
        ''' each requested field the configured name of its tag, else the tag. A required field
        ''' (MustExist 1) that the dataset lacks is reported in message (empty when all resolve).
        ''' </summary>
        Public Shared Function GetApLayersByGPValueCollection(ByRef workMgr As ApProgWorkMgr, ByVal configNode As String, ByVal projectName As String, ByVal layers As ApLayers, ByVal values As Hashtable, ByRef message As String) As ApLayers
            Dim problems As New List(Of String)
            For Each layer As ApLayer In layers
                Dim sName As String = ""
                Dim configured As ApLayer = GetApLayer(workMgr, configNode, projectName, layer.TagName, sName)
                Dim value As IGPValue = If(values IsNot Nothing AndAlso values.ContainsKey(layer.TagName), TryCast(values(layer.TagName), IGPValue), Nothing)
                Dim sPath As String = If(value Is Nothing OrElse value.IsEmpty(), sName, value.GetAsText())
                Dim dataset As IDataset = Nothing
                If Not String.IsNullOrEmpty(sPath) Then
                    If sPath.IndexOfAny({"\"c, "/"c}) < 0 Then dataset = MapDataset(sPath)
                    If dataset IsNot Nothing Then
                        sPath = CatalogPath(dataset)
                    Else
                        Try
                            dataset = ESRI.ArcGIS.StandIn.StandInData.OpenDataset(sPath)
                        Catch ex As Exception
                            dataset = Nothing
                        End Try
                    End If
                End If
                If dataset Is Nothing AndAlso Not layer.ForInput AndAlso Not String.IsNullOrEmpty(sPath) Then dataset = CreateOutput(layer, configured, sPath)
                sPath = If(sPath, "").Replace("/", "\")
                Dim cut As Integer = sPath.LastIndexOf("\"c)
                layer.Name = If(cut >= 0, sPath.Substring(cut + 1), sPath)
                layer.TargetLocation = If(cut >= 0, sPath.Substring(0, cut), "")
                For Each field As ApField In layer.Fields
                    Dim mapped As ApField = If(configured Is Nothing, Nothing, configured.Fields.GetApFieldByTagName(field.TagName))
                    field.Name = If(mapped IsNot Nothing AndAlso Not String.IsNullOrEmpty(mapped.Name), mapped.Name, field.TagName)
                    Dim cls As IClass = TryCast(dataset, IClass)
                    If field.MustExist = 1 AndAlso cls IsNot Nothing AndAlso cls.FindField(field.Name) < 0 Then
                        problems.Add("Field " & field.Name & " (" & field.TagName & ") not found in " & layer.Name)
                    End If
                Next
            Next
            message = String.Join("; ", problems)
            Return layers
        End Function

        ''' <summary>The dataset of the focus map's layer or standalone table of that name.</summary>
        Private Shared Function MapDataset(ByVal name As String) As IDataset
            Dim map As ESRI.ArcGIS.Carto.IMap = TryCast(ESRI.ArcGIS.StandIn.StandInData.FocusMap, ESRI.ArcGIS.Carto.IMap)
            If map Is Nothing Then Return Nothing
            For i As Integer = 0 To map.LayerCount - 1
                Dim fl As ESRI.ArcGIS.Carto.IFeatureLayer = TryCast(map.Layer(i), ESRI.ArcGIS.Carto.IFeatureLayer)
                If fl IsNot Nothing AndAlso String.Equals(fl.Name, name, StringComparison.OrdinalIgnoreCase) Then Return TryCast(fl.FeatureClass, IDataset)
            Next
            Dim tables As ESRI.ArcGIS.Carto.IStandaloneTableCollection = TryCast(map, ESRI.ArcGIS.Carto.IStandaloneTableCollection)
            If tables Is Nothing Then Return Nothing
            For i As Integer = 0 To tables.StandaloneTableCount - 1
                If String.Equals(tables.StandaloneTable(i).Name, name, StringComparison.OrdinalIgnoreCase) Then Return TryCast(tables.StandaloneTable(i).Table, IDataset)
            Next
            Return Nothing
        End Function

        ''' <summary>A dataset's catalog path: its workspace, its feature dataset where it has one, its name.</summary>
        Private Shared Function CatalogPath(ByVal dataset As IDataset) As String
            Dim fc As IFeatureClass = TryCast(dataset, IFeatureClass)
            Dim sPath As String = dataset.Workspace.PathName
            If fc IsNot Nothing AndAlso fc.FeatureDataset IsNot Nothing Then sPath &= "\" & fc.FeatureDataset.Name
            Return sPath & "\" & dataset.Name
        End Function
    End Class

End Namespace
