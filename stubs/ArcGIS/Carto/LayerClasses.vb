' Stand-in for the host's layer coclasses (ESRI.ArcGIS.Carto): a feature layer over a feature
' class with its selection, a raster layer over a raster dataset, a group layer; renderers,
' labels and colours are plain state.
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Namespace ESRI.ArcGIS.Carto

    Partial Public Class FeatureLayer
        Implements IGeoFeatureLayer, IFeatureSelection, ILegendInfo, IFeatureLayerDefinition

        Private m_name As String
        Private m_selection As ISelectionSet
        Private ReadOnly m_legend As New LegendGroupClass

        ''' <summary>The layer's name; the feature class's alias until one is set.</summary>
        Public Property Name As String Implements ILayer.Name
            Get
                If m_name Is Nothing AndAlso FeatureClass IsNot Nothing Then Return FeatureClass.AliasName
                Return If(m_name, "")
            End Get
            Set(ByVal value As String)
                m_name = value
            End Set
        End Property

        Public Property Visible As Boolean = True Implements ILayer.Visible

        Public ReadOnly Property Valid As Boolean Implements ILayer.Valid
            Get
                Return FeatureClass IsNot Nothing
            End Get
        End Property

        Public Property FeatureClass As IFeatureClass Implements IFeatureLayer.FeatureClass
        Public Property AnnotationProperties As IAnnotateLayerPropertiesCollection Implements IGeoFeatureLayer.AnnotationProperties
        Public Property DisplayAnnotation As Boolean Implements IGeoFeatureLayer.DisplayAnnotation
        Public Property DisplayField As String = "" Implements IGeoFeatureLayer.DisplayField
        Public Property SelectionColor As IColor Implements IFeatureSelection.SelectionColor

        ''' <summary>The selected features; an empty selection of the feature class until something is selected.</summary>
        Public Property SelectionSet As ISelectionSet Implements IFeatureSelection.SelectionSet
            Get
                If m_selection Is Nothing AndAlso FeatureClass IsNot Nothing Then
                    m_selection = FeatureClass.Select(Nothing, esriSelectionType.esriSelectionTypeIDSet, esriSelectionOption.esriSelectionOptionEmpty, Nothing)
                End If
                Return m_selection
            End Get
            Set(ByVal value As ISelectionSet)
                m_selection = value
            End Set
        End Property

        Public Sub Clear() Implements IFeatureSelection.Clear
            m_selection = Nothing
        End Sub

        ''' <summary>Selects the features of the layer (within its definition) that the filter
        ''' finds, combined with the current selection as the method says.</summary>
        Public Sub SelectFeatures(ByVal filter As IQueryFilter, ByVal method As esriSelectionResultEnum, ByVal justOne As Boolean) Implements IFeatureSelection.SelectFeatures
            Dim found As ISelectionSet = FeatureClass.Select(WithDefinition(filter), esriSelectionType.esriSelectionTypeIDSet, If(justOne, esriSelectionOption.esriSelectionOptionOnlyOne, esriSelectionOption.esriSelectionOptionNormal), Nothing)
            If method = esriSelectionResultEnum.esriSelectionResultNew OrElse m_selection Is Nothing Then
                If method = esriSelectionResultEnum.esriSelectionResultNew OrElse method = esriSelectionResultEnum.esriSelectionResultAdd OrElse method = esriSelectionResultEnum.esriSelectionResultXOR Then
                    m_selection = found
                Else
                    m_selection = Nothing
                End If
                Return
            End If
            Dim before As List(Of Integer) = IDs(m_selection), added As List(Of Integer) = IDs(found)
            Dim result As New List(Of Integer)
            Select Case method
                Case esriSelectionResultEnum.esriSelectionResultAdd
                    result.AddRange(before) : result.AddRange(added.Where(Function(i) Not before.Contains(i)))
                Case esriSelectionResultEnum.esriSelectionResultSubtract
                    result.AddRange(before.Where(Function(i) Not added.Contains(i)))
                Case esriSelectionResultEnum.esriSelectionResultAnd
                    result.AddRange(before.Where(Function(i) added.Contains(i)))
                Case Else
                    result.AddRange(before.Where(Function(i) Not added.Contains(i))) : result.AddRange(added.Where(Function(i) Not before.Contains(i)))
            End Select
            m_selection = FeatureClass.Select(Nothing, esriSelectionType.esriSelectionTypeIDSet, esriSelectionOption.esriSelectionOptionEmpty, Nothing)
            For Each id As Integer In result
                m_selection.Add(id)
            Next
        End Sub

        Private Shared Function IDs(ByVal sel As ISelectionSet) As List(Of Integer)
            Dim list As New List(Of Integer)
            Dim cursor As ICursor = Nothing
            sel.Search(Nothing, False, cursor)
            Dim row As IRow = cursor.NextRow()
            Do While row IsNot Nothing
                list.Add(row.OID)
                row = cursor.NextRow()
            Loop
            Return list
        End Function

        ''' <summary>The layer's definition query; searches and selections through the layer see
        ''' only the features it lets through.</summary>
        Public Property DefinitionExpression As String = "" Implements IFeatureLayerDefinition.DefinitionExpression

        ''' <summary>The filter with the definition query joined to its where clause (a trailing
        ''' ORDER BY stays at the end).</summary>
        Friend Function WithDefinition(ByVal filter As IQueryFilter) As IQueryFilter
            If String.IsNullOrWhiteSpace(DefinitionExpression) Then Return filter
            Dim where As String = If(filter Is Nothing, "", If(filter.WhereClause, ""))
            Dim orderBy As String = ""
            Dim pos As Integer = where.ToUpperInvariant().LastIndexOf("ORDER BY")
            If pos >= 0 Then
                orderBy = " " & where.Substring(pos)
                where = where.Substring(0, pos)
            End If
            Dim combined As String = "(" & DefinitionExpression & ")"
            If where.Trim() <> "" Then combined &= " AND (" & where.Trim() & ")"
            combined &= orderBy
            Dim spatial As ISpatialFilter = TryCast(filter, ISpatialFilter)
            If spatial IsNot Nothing Then
                Return New SpatialFilter() With {.WhereClause = combined, .SubFields = spatial.SubFields, .Geometry = spatial.Geometry, .GeometryField = spatial.GeometryField, .SpatialRel = spatial.SpatialRel}
            End If
            Return New QueryFilter() With {.WhereClause = combined, .SubFields = If(filter Is Nothing, "*", filter.SubFields)}
        End Function

        ''' <summary>
        ''' The index is ignored here, so every index gives this layer's single group, which has no
        ''' link to the renderer. In ArcObjects a layer's legend groups come from its renderer and
        ''' are counted by LegendGroupCount.
        ''' </summary>
        Public ReadOnly Property LegendGroup(ByVal index As Integer) As ILegendGroup Implements ILegendInfo.LegendGroup
            Get
                Return m_legend
            End Get
        End Property
    End Class

    Partial Public Class FeatureLayerClass
        Inherits FeatureLayer
    End Class

    Partial Public Class LegendGroupClass
        Implements ILegendGroup

        Public Property Visible As Boolean = True Implements ILegendGroup.Visible
        Public Property Heading As String = "" Implements ILegendGroup.Heading
    End Class

    Partial Public Class RasterLayer
        Implements IRasterLayer, ILegendInfo

        Private m_raster As IRaster
        Private ReadOnly m_legend As New LegendGroupClass

        Public Property Name As String = "" Implements ILayer.Name
        Public Property Visible As Boolean = True Implements ILayer.Visible

        Public ReadOnly Property Valid As Boolean Implements ILayer.Valid
            Get
                Return m_raster IsNot Nothing
            End Get
        End Property

        Public ReadOnly Property Raster As IRaster Implements IRasterLayer.Raster
            Get
                Return m_raster
            End Get
        End Property

        Public Sub CreateFromDataset(ByVal rasterDataset As IRasterDataset) Implements IRasterLayer.CreateFromDataset
            m_raster = rasterDataset.CreateDefaultRaster()
            If Name = "" AndAlso TypeOf rasterDataset Is IDataset Then Name = CType(rasterDataset, IDataset).Name
        End Sub

        Public Sub CreateFromRaster(ByVal raster As IRaster) Implements IRasterLayer.CreateFromRaster
            m_raster = raster
        End Sub

        ''' <summary>
        ''' In this stub the raster layer's renderer stays Nothing until one is set. In ArcObjects,
        ''' creating a raster layer from a dataset or raster gives it a default renderer.
        ''' </summary>
        Public Property Renderer As IRasterRenderer Implements IRasterLayer.Renderer

        Public ReadOnly Property LegendGroup(ByVal index As Integer) As ILegendGroup Implements ILegendInfo.LegendGroup
            Get
                Return m_legend
            End Get
        End Property
    End Class

    Partial Public Class RasterLayerClass
        Inherits RasterLayer
    End Class

    Partial Public Class GroupLayer
        Implements IGroupLayer, ICompositeLayer

        Private ReadOnly m_layers As New List(Of ILayer)

        Public Property Name As String = "" Implements ILayer.Name
        Public Property Visible As Boolean = True Implements ILayer.Visible
        Public Property Expanded As Boolean Implements IGroupLayer.Expanded

        Public ReadOnly Property Valid As Boolean Implements ILayer.Valid
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property Count As Integer Implements ICompositeLayer.Count
            Get
                Return m_layers.Count
            End Get
        End Property

        Public ReadOnly Property Layer(ByVal index As Integer) As ILayer Implements ICompositeLayer.Layer
            Get
                Return m_layers(index)
            End Get
        End Property

        Public Sub Add(ByVal layer As ILayer) Implements IGroupLayer.Add
            m_layers.Add(layer)
        End Sub

        Public Sub Clear() Implements IGroupLayer.Clear
            m_layers.Clear()
        End Sub
    End Class

    Partial Public Class StandaloneTable
        Implements IStandaloneTable

        Public Property Name As String = "" Implements IStandaloneTable.Name
        Public Property Table As ITable Implements IStandaloneTable.Table
    End Class

End Namespace

Namespace ESRI.ArcGIS.Carto

    Partial Public Class UniqueValueRenderer
        Implements IUniqueValueRenderer, IFeatureRenderer

        Private ReadOnly m_fields As New List(Of String)

        Public Property FieldCount As Integer Implements IUniqueValueRenderer.FieldCount
            Get
                Return m_fields.Count
            End Get
            Set(ByVal value As Integer)
                Do While m_fields.Count < value
                    m_fields.Add("")
                Loop
                If m_fields.Count > value Then m_fields.RemoveRange(value, m_fields.Count - value)
            End Set
        End Property

        Public Property Field(ByVal index As Integer) As String Implements IUniqueValueRenderer.Field
            Get
                Return m_fields(index)
            End Get
            Set(ByVal value As String)
                m_fields(index) = value
            End Set
        End Property
    End Class

    Partial Public Class UniqueValueRendererClass
        Inherits UniqueValueRenderer
    End Class

    ''' <summary>The old geoprocessor's operations; dissolve is not part of the stand-in.</summary>
    Partial Public Class BasicGeoprocessor
        Implements IBasicGeoprocessor

        Public Function Dissolve(ByVal inputTable As ITable, ByVal useSelected As Boolean, ByVal dissolveField As String, ByVal summaryFields As String, ByVal outputName As IDatasetName) As ITable Implements IBasicGeoprocessor.Dissolve
            Throw New NotImplementedException()
        End Function
    End Class

End Namespace
