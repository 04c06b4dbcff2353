' Stand-in for the host's polygon coclass (ESRI.ArcGIS.Geometry): rings of points (outer rings
' and holes) built with AddPoint / AddGeometry, with the area (signed: a clockwise ring counts
' positive, a counterclockwise one, a hole, negative), centroid, label point and perimeter.
Imports Nts = NetTopologySuite.Geometries

Namespace ESRI.ArcGIS.Geometry

    Partial Public Class Polygon
        Inherits PointListGeometry
        Implements IPolygon, IArea

        Public Overrides ReadOnly Property GeometryType As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryPolygon
            End Get
        End Property

        Protected Overrides Function NewPart() As PointSequence
            Return New RingClass() With {.ZAware = ZAware}
        End Function

        Friend ReadOnly Property Rings As IEnumerable(Of RingClass)
            Get
                Return Parts.OfType(Of RingClass)()
            End Get
        End Property

        ''' <summary>The rings as NTS polygons: each clockwise ring (or any ring no outer ring
        ''' holds) an outer ring, each counterclockwise ring inside one a hole of the smallest
        ''' outer ring holding it.</summary>
        Friend Overrides Function ToNtsGeometry() As Nts.Geometry
            Dim shells As New List(Of KeyValuePair(Of Nts.Polygon, List(Of Nts.LinearRing)))
            For Each r As RingClass In Rings.Where(Function(x) x.Coordinates(False, True).Length >= 4).OrderByDescending(Function(x) Math.Abs(x.SignedArea))
                Dim ring As Nts.LinearRing = NtsGeometry.Factory.CreateLinearRing(r.Coordinates(ZAware, True))
                Dim holder As Nts.Polygon = Nothing
                If r.SignedArea < 0 Then
                    holder = shells.Select(Function(s) s.Key).Where(Function(s) s.Contains(ring.InteriorPoint) OrElse s.Covers(ring)).OrderBy(Function(s) s.Area).FirstOrDefault()
                End If
                If holder Is Nothing Then
                    shells.Add(New KeyValuePair(Of Nts.Polygon, List(Of Nts.LinearRing))(NtsGeometry.Factory.CreatePolygon(ring), New List(Of Nts.LinearRing)))
                Else
                    shells.First(Function(s) s.Key Is holder).Value.Add(ring)
                End If
            Next
            Dim polys As Nts.Polygon() = shells.Select(Function(s) NtsGeometry.Factory.CreatePolygon(CType(s.Key.ExteriorRing, Nts.LinearRing), s.Value.ToArray())).ToArray()
            If polys.Length = 1 Then Return polys(0)
            Return NtsGeometry.Factory.CreateMultiPolygon(polys)
        End Function

        ''' <summary>Closes every ring: its first point is added at its end where they differ.</summary>
        Public Sub Close() Implements IPolygon.Close
            For Each r As RingClass In Rings
                If r.Pts.Count = 0 Then Continue For
                Dim first As IPoint = r.Pts(0), last As IPoint = r.Pts(r.Pts.Count - 1)
                If first.X <> last.X OrElse first.Y <> last.Y Then r.Pts.Add(CopyPoint(first))
            Next
        End Sub

        ''' <summary>The sum of the rings' signed areas: positive for clockwise outer rings, holes
        ''' (counterclockwise) subtract.</summary>
        Public ReadOnly Property Area As Double Implements IArea.Area
            Get
                Return Rings.Sum(Function(r) r.SignedArea)
            End Get
        End Property

        Public ReadOnly Property Centroid As IPoint Implements IArea.Centroid
            Get
                Return AreaPoint(Function(g) g.Centroid)
            End Get
        End Property

        ''' <summary>A point inside the polygon.</summary>
        Public ReadOnly Property LabelPoint As IPoint Implements IArea.LabelPoint
            Get
                Return AreaPoint(Function(g) g.InteriorPoint)
            End Get
        End Property

        Private Function AreaPoint(ByVal pick As Func(Of Nts.Geometry, Nts.Point)) As IPoint
            Dim g As Nts.Geometry = ToNtsGeometry()
            Dim p As Nts.Point = Nothing
            Try
                p = pick(g)
            Catch ex As NetTopologySuite.Geometries.TopologyException
                p = pick(NetTopologySuite.Geometries.Utilities.GeometryFixer.Fix(g))
            End Try
            Dim r As New PointClass() With {.SpatialReference = SpatialReference}
            If p IsNot Nothing AndAlso Not p.IsEmpty Then r.PutCoords(p.X, p.Y)
            Return r
        End Function

        Private ReadOnly Property CurveLength As Double Implements ICurve.Length
            Get
                Return Length
            End Get
        End Property

        Private ReadOnly Property CurveFromPoint As IPoint Implements ICurve.FromPoint
            Get
                Return FromPoint
            End Get
        End Property

        Private ReadOnly Property CurveToPoint As IPoint Implements ICurve.ToPoint
            Get
                Return ToPoint
            End Get
        End Property

        ''' <summary>The nearest point on the polygon's outline.</summary>
        Private Sub CurveQueryPointAndDistance(ByVal extension As esriSegmentExtension, ByVal inPoint As IPoint, ByVal asRatio As Boolean, ByVal outPoint As IPoint, ByRef distanceAlongCurve As Double, ByRef distanceFromCurve As Double, ByRef bRightSide As Boolean) Implements ICurve.QueryPointAndDistance
            QueryPointAndDistance(extension, inPoint, asRatio, outPoint, distanceAlongCurve, distanceFromCurve, bRightSide)
        End Sub

        Private Sub CurveGetSubcurve(ByVal fromDistance As Double, ByVal toDistance As Double, ByVal asRatio As Boolean, ByRef outSubcurve As ICurve) Implements ICurve.GetSubcurve
            GetSubcurve(fromDistance, toDistance, asRatio, outSubcurve)
        End Sub
    End Class

    Partial Public Class PolygonClass
        Inherits Polygon
    End Class

End Namespace
