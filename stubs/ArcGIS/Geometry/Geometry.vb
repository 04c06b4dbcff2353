' Stand-in for the host's geometry library (ESRI.ArcGIS.Geometry): the contracts of points,
' curves, polygons, envelopes, spatial references and the geometry operators.
Imports ESRI.ArcGIS.esriSystem

Namespace ESRI.ArcGIS.Geometry

    Partial Public Interface IGeometry
        ''' <summary>
        ''' IGeometry here lacks the host's Dimension, QueryEnvelope and SnapToSpatialReference
        ''' members.
        ''' </summary>
        ReadOnly Property GeometryType As esriGeometryType
        ReadOnly Property IsEmpty As Boolean
        Property SpatialReference As ISpatialReference
        ReadOnly Property Envelope As IEnvelope
        Sub SetEmpty()
    End Interface

    Partial Public Interface IPoint
        Inherits IGeometry
        Property X As Double
        Property Y As Double
        Property Z As Double
        Property M As Double
        Sub PutCoords(ByVal X As Double, ByVal Y As Double)
        Sub QueryCoords(ByRef X As Double, ByRef Y As Double)
    End Interface

    Partial Public Interface IEnvelope
        Inherits IGeometry
        Property XMin As Double
        Property YMin As Double
        Property XMax As Double
        Property YMax As Double
        ReadOnly Property Width As Double
        ReadOnly Property Height As Double
        Sub PutCoords(ByVal XMin As Double, ByVal YMin As Double, ByVal XMax As Double, ByVal YMax As Double)
    End Interface

    Partial Public Interface ICurve
        Inherits IGeometry
        ReadOnly Property Length As Double
        ReadOnly Property FromPoint As IPoint
        ReadOnly Property ToPoint As IPoint
        Sub QueryPointAndDistance(ByVal extension As esriSegmentExtension, ByVal inPoint As IPoint, ByVal asRatio As Boolean, ByVal outPoint As IPoint, ByRef distanceAlongCurve As Double, ByRef distanceFromCurve As Double, ByRef bRightSide As Boolean)
    End Interface

    Partial Public Interface IPolycurve
        Inherits ICurve
    End Interface

    Partial Public Interface IPolyline
        Inherits IPolycurve
    End Interface

    Partial Public Interface IPolygon
        Inherits IPolycurve
    End Interface

    Partial Public Interface IRing
        Inherits ICurve
    End Interface

    Partial Public Interface IPnt
        Property X As Double
        Property Y As Double
    End Interface

    Partial Public Interface IArea
        ReadOnly Property Area As Double
        ReadOnly Property Centroid As IPoint
    End Interface

    Partial Public Interface IPointCollection
        ReadOnly Property PointCount As Integer
        ReadOnly Property Point(ByVal index As Integer) As IPoint
        Sub AddPoint(ByVal inPoint As IPoint, Optional ByRef before As Object = Nothing, Optional ByRef after As Object = Nothing)
        Sub RemovePoints(ByVal index As Integer, ByVal count As Integer)
    End Interface

    Partial Public Interface IGeometryCollection
        ReadOnly Property GeometryCount As Integer
        ReadOnly Property Geometry(ByVal index As Integer) As IGeometry
        Sub AddGeometry(ByVal inGeometry As IGeometry, Optional ByRef before As Object = Nothing, Optional ByRef after As Object = Nothing)
        Sub RemoveGeometries(ByVal index As Integer, ByVal count As Integer)
    End Interface

    Partial Public Interface ITopologicalOperator
        ''' <summary>
        ''' Only these five operators and the simple flag are declared; the host interface also has
        ''' Boundary, Clip, ConvexHull, Cut, SymmetricDifference and the clipped queries.
        ''' </summary>
        Property IsKnownSimple As Boolean
        Sub Simplify()
        Function Buffer(ByVal distance As Double) As IGeometry
        Function Intersect(ByVal other As IGeometry, ByVal resultDimension As esriGeometryDimension) As IGeometry
        Function Union(ByVal other As IGeometry) As IGeometry
        Function Difference(ByVal other As IGeometry) As IGeometry
    End Interface

    Partial Public Interface ITopologicalOperator2
        Inherits ITopologicalOperator
    End Interface

    Partial Public Interface ISpatialReference
        ReadOnly Property Name As String
        ReadOnly Property ZCoordinateUnit As ILinearUnit
        Sub GetFalseOriginAndUnits(ByRef falseX As Double, ByRef falseY As Double, ByRef xyUnits As Double)
        Sub SetFalseOriginAndUnits(ByVal falseX As Double, ByVal falseY As Double, ByVal xyUnits As Double)
    End Interface

    Partial Public Interface IProjectedCoordinateSystem
        Inherits ISpatialReference
        ReadOnly Property CoordinateUnit As ILinearUnit
    End Interface

    Partial Public Interface IProjectedCoordinateSystem2
        Inherits IProjectedCoordinateSystem
    End Interface

    Partial Public Interface IProjectedCoordinateSystem3
        Inherits IProjectedCoordinateSystem2
    End Interface

    Partial Public Interface IGeographicCoordinateSystem
        Inherits ISpatialReference
        ReadOnly Property CoordinateUnit As IAngularUnit
    End Interface

    Partial Public Interface IGeographicCoordinateSystem2
        Inherits IGeographicCoordinateSystem
    End Interface

    Partial Public Interface IUnknownCoordinateSystem
        Inherits ISpatialReference
    End Interface

    Partial Public Interface IUnit
        ReadOnly Property Name As String
        ReadOnly Property ConversionFactor As Double
    End Interface

    Partial Public Interface ILinearUnit
        Inherits IUnit
        ReadOnly Property MetersPerUnit As Double
    End Interface

    Partial Public Interface IAngularUnit
        Inherits IUnit
    End Interface

End Namespace
