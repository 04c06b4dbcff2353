' Stand-in for the host's ESRI.ArcGIS.Geometry members that the drainage parts call beside those
' of the other parts: envelope expansion, sub-curves, label points, and the envelope and
' multipoint coclasses holding their coordinates.
Namespace ESRI.ArcGIS.Geometry

    Partial Public Interface IEnvelope
        Inherits IGeometry
        Sub QueryCoords(ByRef XMin As Double, ByRef YMin As Double, ByRef XMax As Double, ByRef YMax As Double)
        Sub Expand(ByVal dx As Double, ByVal dy As Double, ByVal asRatio As Boolean)
    End Interface

    Partial Public Interface ICurve
        Inherits IGeometry
        Sub GetSubcurve(ByVal fromDistance As Double, ByVal toDistance As Double, ByVal asRatio As Boolean, ByRef outSubcurve As ICurve)
    End Interface

    Partial Public Interface IArea
        ReadOnly Property LabelPoint As IPoint
    End Interface

    Partial Public Interface IRelationalOperator
        Function Contains(ByVal other As IGeometry) As Boolean
    End Interface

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

        Public Sub SetEmpty() Implements IGeometry.SetEmpty
            PutCoords(0, 0, -1, -1)
        End Sub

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
    Partial Public Class Multipoint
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

        Public Sub RemovePoints(ByVal index As Integer, ByVal count As Integer) Implements IPointCollection.RemovePoints
            m_points.RemoveRange(index, count)
        End Sub

        Public Sub SetEmpty() Implements IGeometry.SetEmpty
            m_points.Clear()
        End Sub
    End Class

    Partial Public Class MultipointClass
        Inherits Multipoint
    End Class

End Namespace

Namespace ESRI.ArcGIS.Geometry

End Namespace

Namespace ESRI.ArcGIS.Geometry

    Partial Public Class Polygon
        Public Sub GetSubcurve(ByVal fromDistance As Double, ByVal toDistance As Double, ByVal asRatio As Boolean, ByRef outSubcurve As ICurve) Implements ICurve.GetSubcurve
            Throw New NotImplementedException()
        End Sub

        Public ReadOnly Property LabelPoint As IPoint Implements IArea.LabelPoint
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class

End Namespace
