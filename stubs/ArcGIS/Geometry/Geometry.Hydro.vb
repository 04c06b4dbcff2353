' Stand-in for the host's ESRI.ArcGIS.Geometry library: the geometry contracts and the point,
' multipoint and envelope coclasses, holding their coordinates.
Namespace ESRI.ArcGIS.Geometry

    Public Enum esriGeometryType
        esriGeometryNull = 0
        esriGeometryPoint = 1
        esriGeometryMultipoint = 2
        esriGeometryPolyline = 3
        esriGeometryPolygon = 4
        esriGeometryEnvelope = 5
        esriGeometryAny = 7
    End Enum

    Public Enum esriGeometryDimension
        esriGeometryNoDimension = -1
        esriGeometry0Dimension = 1
        esriGeometry1Dimension = 2
        esriGeometry2Dimension = 4
        esriGeometry25Dimension = 5
        esriGeometry3Dimension = 6
    End Enum

    Public Enum esriSegmentExtension
        esriNoExtension = 0
        esriExtendTangentAtFrom = 1
        esriExtendTangentAtTo = 2
        esriExtendTangents = 3
    End Enum

    Partial Public Interface ISpatialReference
        Property Name As String
    End Interface

    Partial Public Interface IGeometry
        ReadOnly Property GeometryType As esriGeometryType
        ReadOnly Property Envelope As IEnvelope
        ReadOnly Property IsEmpty As Boolean
        Property SpatialReference As ISpatialReference
    End Interface

    Partial Public Interface IPoint
        Inherits IGeometry
        Property X As Double
        Property Y As Double
        Property Z As Double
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
        Sub QueryCoords(ByRef XMin As Double, ByRef YMin As Double, ByRef XMax As Double, ByRef YMax As Double)
        Sub Expand(ByVal dx As Double, ByVal dy As Double, ByVal asRatio As Boolean)
    End Interface

    Partial Public Interface ICurve
        Inherits IGeometry
        ReadOnly Property Length As Double
        Property FromPoint As IPoint
        Property ToPoint As IPoint
        Sub GetSubcurve(ByVal fromDistance As Double, ByVal toDistance As Double, ByVal asRatio As Boolean, ByRef outSubcurve As ICurve)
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

    Partial Public Interface IArea
        ReadOnly Property Area As Double
        ReadOnly Property Centroid As IPoint
        ReadOnly Property LabelPoint As IPoint
    End Interface

    Partial Public Interface IPointCollection
        ReadOnly Property PointCount As Integer
        ReadOnly Property Point(ByVal i As Integer) As IPoint
        Sub AddPoint(ByVal inPoint As IPoint, Optional ByRef before As Object = Nothing, Optional ByRef after As Object = Nothing)
    End Interface

    Partial Public Interface ITopologicalOperator
        Function Intersect(ByVal other As IGeometry, ByVal resultDimension As esriGeometryDimension) As IGeometry
        Function Buffer(ByVal distance As Double) As IGeometry
    End Interface

    Partial Public Interface IRelationalOperator
        Function Contains(ByVal other As IGeometry) As Boolean
    End Interface

    ''' <summary>A point holds its coordinates.</summary>
    Partial Public Class PointClass
        Implements IPoint

        Public Property X As Double Implements IPoint.X
        Public Property Y As Double Implements IPoint.Y
        Public Property Z As Double Implements IPoint.Z
        Public Property SpatialReference As ISpatialReference Implements IGeometry.SpatialReference

        Public ReadOnly Property GeometryType As esriGeometryType Implements IGeometry.GeometryType
            Get
                Return esriGeometryType.esriGeometryPoint
            End Get
        End Property

        Public ReadOnly Property IsEmpty As Boolean Implements IGeometry.IsEmpty
            Get
                Return Double.IsNaN(X) OrElse Double.IsNaN(Y)
            End Get
        End Property

        Public ReadOnly Property Envelope As IEnvelope Implements IGeometry.Envelope
            Get
                Dim e As New EnvelopeClass()
                e.PutCoords(X, Y, X, Y)
                Return e
            End Get
        End Property

        Public Sub PutCoords(ByVal X As Double, ByVal Y As Double) Implements IPoint.PutCoords
            Me.X = X
            Me.Y = Y
        End Sub

        Public Sub QueryCoords(ByRef X As Double, ByRef Y As Double) Implements IPoint.QueryCoords
            X = Me.X
            Y = Me.Y
        End Sub
    End Class

    Partial Public Class Point
        Inherits PointClass
    End Class

    ''' <summary>An envelope holds its corners; Expand grows it about its centre.</summary>
    Partial Public Class EnvelopeClass
        Implements IEnvelope

        Public Property XMin As Double Implements IEnvelope.XMin
        Public Property YMin As Double Implements IEnvelope.YMin
        Public Property XMax As Double Implements IEnvelope.XMax
        Public Property YMax As Double Implements IEnvelope.YMax
        Public Property SpatialReference As ISpatialReference Implements IGeometry.SpatialReference

        Public ReadOnly Property Width As Double Implements IEnvelope.Width
            Get
                Return XMax - XMin
            End Get
        End Property

        Public ReadOnly Property Height As Double Implements IEnvelope.Height
            Get
                Return YMax - YMin
            End Get
        End Property

        Public ReadOnly Property GeometryType As esriGeometryType Implements IGeometry.GeometryType
            Get
                Return esriGeometryType.esriGeometryEnvelope
            End Get
        End Property

        Public ReadOnly Property IsEmpty As Boolean Implements IGeometry.IsEmpty
            Get
                Return XMax < XMin OrElse YMax < YMin
            End Get
        End Property

        Public ReadOnly Property Envelope As IEnvelope Implements IGeometry.Envelope
            Get
                Dim e As New EnvelopeClass()
                e.PutCoords(XMin, YMin, XMax, YMax)
                Return e
            End Get
        End Property

        Public Sub PutCoords(ByVal XMin As Double, ByVal YMin As Double, ByVal XMax As Double, ByVal YMax As Double) Implements IEnvelope.PutCoords
            Me.XMin = XMin : Me.YMin = YMin : Me.XMax = XMax : Me.YMax = YMax
        End Sub

        Public Sub QueryCoords(ByRef XMin As Double, ByRef YMin As Double, ByRef XMax As Double, ByRef YMax As Double) Implements IEnvelope.QueryCoords
            XMin = Me.XMin : YMin = Me.YMin : XMax = Me.XMax : YMax = Me.YMax
        End Sub

        Public Sub Expand(ByVal dx As Double, ByVal dy As Double, ByVal asRatio As Boolean) Implements IEnvelope.Expand
            Dim hw As Double = If(asRatio, Width * dx, Width + 2 * dx) / 2
            Dim hh As Double = If(asRatio, Height * dy, Height + 2 * dy) / 2
            Dim cx As Double = (XMin + XMax) / 2, cy As Double = (YMin + YMax) / 2
            PutCoords(cx - hw, cy - hh, cx + hw, cy + hh)
        End Sub
    End Class

    ''' <summary>A multipoint holds its points in order.</summary>
    Partial Public Class MultipointClass
        Implements IGeometry, IPointCollection

        Private ReadOnly m_points As New List(Of IPoint)

        Public Property SpatialReference As ISpatialReference Implements IGeometry.SpatialReference

        Public ReadOnly Property GeometryType As esriGeometryType Implements IGeometry.GeometryType
            Get
                Return esriGeometryType.esriGeometryMultipoint
            End Get
        End Property

        Public ReadOnly Property IsEmpty As Boolean Implements IGeometry.IsEmpty
            Get
                Return m_points.Count = 0
            End Get
        End Property

        Public ReadOnly Property Envelope As IEnvelope Implements IGeometry.Envelope
            Get
                Dim e As New EnvelopeClass()
                e.PutCoords(m_points.Min(Function(p) p.X), m_points.Min(Function(p) p.Y), m_points.Max(Function(p) p.X), m_points.Max(Function(p) p.Y))
                Return e
            End Get
        End Property

        Public ReadOnly Property PointCount As Integer Implements IPointCollection.PointCount
            Get
                Return m_points.Count
            End Get
        End Property

        Public ReadOnly Property Point(ByVal i As Integer) As IPoint Implements IPointCollection.Point
            Get
                Return m_points(i)
            End Get
        End Property

        Public Sub AddPoint(ByVal inPoint As IPoint, Optional ByRef before As Object = Nothing, Optional ByRef after As Object = Nothing) Implements IPointCollection.AddPoint
            m_points.Add(inPoint)
        End Sub
    End Class

    Partial Public Class Multipoint
        Inherits MultipointClass
    End Class

End Namespace

Namespace ESRI.ArcGIS.Geometry

    Partial Public Interface IPnt
        Property X As Double
        Property Y As Double
    End Interface

End Namespace
