' Stand-in for the host's ESRI.ArcGIS.Carto layers: feature and raster layers with their
' selection, identify, display table and joins, and the map's active view.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Namespace ESRI.ArcGIS.Carto

    Partial Public Interface IMap
        ReadOnly Property SelectionCount As Integer
    End Interface

    Partial Public Interface IActiveView
        Property Extent As IEnvelope
        Sub Refresh()
    End Interface

    Partial Public Interface IFeatureLayer
        Inherits ILayer
        Property FeatureClass As IFeatureClass
    End Interface

    Partial Public Interface IGeoFeatureLayer
        Inherits IFeatureLayer
    End Interface

    Partial Public Interface IFeatureSelection
        Property SelectionSet As ISelectionSet
    End Interface

    Partial Public Interface IRasterLayer
        Inherits ILayer
        ReadOnly Property Raster As IRaster
        Sub CreateFromDataset(ByVal RasterDataset As IRasterDataset)
    End Interface

    Partial Public Interface IIdentify
        Function Identify(ByVal geom As IGeometry) As IArray
    End Interface

    Partial Public Interface IIdentifyObj
    End Interface

    Partial Public Interface IRasterIdentifyObj
        ReadOnly Property MapTip As String
    End Interface

    Partial Public Interface IDisplayTable
        ReadOnly Property DisplayTable As ITable
    End Interface

    Partial Public Interface IDisplayRelationshipClass
        Sub DisplayRelationshipClass(ByVal relClass As IRelationshipClass, ByVal JoinType As esriJoinType)
    End Interface

    ''' <summary>The map is its own active view: it holds the visible extent; a refresh draws
    ''' nothing.</summary>
    Partial Public Class MapClass
        Implements IActiveView

        Public Property Extent As IEnvelope Implements IActiveView.Extent

        Public Sub Refresh() Implements IActiveView.Refresh
        End Sub

        Public ReadOnly Property SelectionCount As Integer Implements IMap.SelectionCount
            Get
                Dim n As Integer = 0
                For i As Integer = 0 To LayerCount - 1
                    Dim sel As IFeatureSelection = TryCast(Layer(i), IFeatureSelection)
                    If sel IsNot Nothing AndAlso sel.SelectionSet IsNot Nothing Then n += sel.SelectionSet.Count
                Next
                Return n
            End Get
        End Property
    End Class

    ''' <summary>A feature layer holds its feature class and its selection.</summary>
    Partial Public Class FeatureLayerClass
        Implements IGeoFeatureLayer, IFeatureSelection

        Public Property Name As String = "" Implements ILayer.Name
        Public Property Visible As Boolean = True Implements ILayer.Visible
        Public Property FeatureClass As IFeatureClass Implements IFeatureLayer.FeatureClass
        Public Property SelectionSet As ISelectionSet Implements IFeatureSelection.SelectionSet

        Public ReadOnly Property Valid As Boolean Implements ILayer.Valid
            Get
                Return FeatureClass IsNot Nothing
            End Get
        End Property
    End Class

    Partial Public Class FeatureLayer
        Inherits FeatureLayerClass
    End Class

    ''' <summary>A raster layer holds the raster of the dataset it was made from.</summary>
    Partial Public Class RasterLayerClass
        Implements IRasterLayer

        Private m_raster As IRaster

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

        Public Sub CreateFromDataset(ByVal RasterDataset As IRasterDataset) Implements IRasterLayer.CreateFromDataset
            Throw New NotImplementedException()
        End Sub
    End Class

    Partial Public Class RasterLayer
        Inherits RasterLayerClass
    End Class

End Namespace
