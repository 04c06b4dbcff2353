' Stand-in for the host's ESRI.ArcGIS.Carto members that the drainage parts call beside those of
' the other parts: the map's selection count, identify on a layer, display tables and joins.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Namespace ESRI.ArcGIS.Carto

    Partial Public Interface IMap
        ReadOnly Property SelectionCount As Integer
    End Interface

    Partial Public Interface IIdentify
        Function Identify(ByVal geom As IGeometry) As IArray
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

        Public ReadOnly Property SelectionCount As Integer Implements IMap.SelectionCount
            Get
                Dim n As Integer = 0
                For Each l As ILayer In AllLayers(Me)
                    Dim sel As IFeatureSelection = TryCast(l, IFeatureSelection)
                    If sel IsNot Nothing AndAlso sel.SelectionSet IsNot Nothing Then n += sel.SelectionSet.Count
                Next
                Return n
            End Get
        End Property
    End Class

End Namespace
