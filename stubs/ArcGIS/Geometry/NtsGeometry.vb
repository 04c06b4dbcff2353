' Stand-in plumbing, not part of the host's libraries: the stand-in geometries as
' NetTopologySuite geometries and back, for the operators here and for the other stand-ins
' (spatial filters, overlays).
Imports Nts = NetTopologySuite.Geometries

Namespace ESRI.ArcGIS.Geometry

    Public Module NtsGeometry

        ''' <summary>The factory of every NTS geometry made here (floating precision).</summary>
        Public ReadOnly Factory As New Nts.GeometryFactory()

        ''' <summary>The NTS geometry of a stand-in geometry (Z in the coordinates where the geometry
        ''' is Z aware; a polygon's clockwise rings outer rings, counterclockwise ones inside them
        ''' holes; an envelope its rectangle; a multipatch the multipolygon of its rings and
        ''' triangles); an empty geometry collection for Nothing.</summary>
        Public Function ToNts(ByVal geometry As IGeometry) As Nts.Geometry
            If geometry Is Nothing Then Return Factory.CreateGeometryCollection()
            Dim g As GeometryBase = TryCast(geometry, GeometryBase)
            If g Is Nothing Then Throw New ArgumentException("Not a geometry of the stand-in: " & geometry.GetType().FullName)
            Return g.ToNtsGeometry()
        End Function

        ''' <summary>The stand-in geometry of an NTS geometry, of the kind asked for (its parts of that
        ''' dimension; a polygon's outer rings made clockwise and holes counterclockwise). With
        ''' esriGeometryAny or esriGeometryNull the kind follows the NTS geometry (a mixed
        ''' collection gives its highest dimension).</summary>
        Public Function FromNts(ByVal g As Nts.Geometry, Optional ByVal kind As esriGeometryType = esriGeometryType.esriGeometryAny, Optional ByVal zAware As Boolean = False) As IGeometry
            If kind = esriGeometryType.esriGeometryAny OrElse kind = esriGeometryType.esriGeometryNull Then kind = KindOf(g)
            Dim flat As List(Of Nts.Geometry) = Components(g).ToList()
            Select Case kind
                Case esriGeometryType.esriGeometryPoint
                    Dim p As New PointClass() With {.ZAware = zAware}
                    Dim first As Nts.Point = flat.OfType(Of Nts.Point)().FirstOrDefault(Function(x) Not x.IsEmpty)
                    If first IsNot Nothing Then SetPoint(p, first.Coordinate)
                    Return p
                Case esriGeometryType.esriGeometryMultipoint
                    Dim m As New MultipointClass() With {.ZAware = zAware}
                    For Each x As Nts.Point In flat.OfType(Of Nts.Point)()
                        If Not x.IsEmpty Then m.Pts.Add(PointOf(x.Coordinate))
                    Next
                    Return m
                Case esriGeometryType.esriGeometryPolyline, esriGeometryType.esriGeometryPath, esriGeometryType.esriGeometryLine
                    Dim l As New PolylineClass() With {.ZAware = zAware}
                    For Each x As Nts.LineString In flat.OfType(Of Nts.LineString)()
                        If x.IsEmpty Then Continue For
                        Dim part As New PathClass() With {.ZAware = zAware}
                        part.Pts.AddRange(x.Coordinates.Select(AddressOf PointOf))
                        l.Parts.Add(part)
                    Next
                    Return l
                Case esriGeometryType.esriGeometryEnvelope
                    Dim e As New EnvelopeClass()
                    If g.IsEmpty Then
                        e.SetEmpty()
                    Else
                        e.PutCoords(g.EnvelopeInternal.MinX, g.EnvelopeInternal.MinY, g.EnvelopeInternal.MaxX, g.EnvelopeInternal.MaxY)
                    End If
                    Return e
                Case Else
                    Dim multipatch As Boolean = (kind = esriGeometryType.esriGeometryMultiPatch)
                    Dim target As PointListGeometry = If(multipatch, CType(New MultiPatchClass(), PointListGeometry), New PolygonClass())
                    target.ZAware = zAware OrElse multipatch
                    For Each x As Nts.Polygon In flat.OfType(Of Nts.Polygon)()
                        If x.IsEmpty Then Continue For
                        target.Parts.Add(RingOf(x.ExteriorRing, True, zAware, multipatch))
                        For Each hole As Nts.LineString In x.InteriorRings
                            target.Parts.Add(RingOf(hole, False, zAware, multipatch))
                        Next
                    Next
                    Return target
            End Select
        End Function

        ''' <summary>Whether a spatial filter's relation holds, read as the host reads it: the query
        ''' geometry intersects / touches / overlaps / crosses the shape, lies within it or contains
        ''' it; the envelope relations compare envelopes; an undefined relation means intersects.</summary>
        Public Function Satisfies(ByVal queryGeometry As IGeometry, ByVal shape As IGeometry, ByVal relation As ESRI.ArcGIS.Geodatabase.esriSpatialRelEnum) As Boolean
            If queryGeometry Is Nothing OrElse shape Is Nothing OrElse queryGeometry.IsEmpty OrElse shape.IsEmpty Then Return False
            Dim q As Nts.Geometry = ToNts(queryGeometry), s As Nts.Geometry = ToNts(shape)
            Select Case relation
                Case ESRI.ArcGIS.Geodatabase.esriSpatialRelEnum.esriSpatialRelEnvelopeIntersects, ESRI.ArcGIS.Geodatabase.esriSpatialRelEnum.esriSpatialRelIndexIntersects
                    Return q.EnvelopeInternal.Intersects(s.EnvelopeInternal)
                Case ESRI.ArcGIS.Geodatabase.esriSpatialRelEnum.esriSpatialRelTouches : Return Operate(q, s, Function(a, b) a.Touches(b))
                Case ESRI.ArcGIS.Geodatabase.esriSpatialRelEnum.esriSpatialRelOverlaps : Return Operate(q, s, Function(a, b) a.Overlaps(b))
                Case ESRI.ArcGIS.Geodatabase.esriSpatialRelEnum.esriSpatialRelCrosses : Return Operate(q, s, Function(a, b) a.Crosses(b))
                Case ESRI.ArcGIS.Geodatabase.esriSpatialRelEnum.esriSpatialRelWithin : Return Operate(q, s, Function(a, b) a.Within(b))
                Case ESRI.ArcGIS.Geodatabase.esriSpatialRelEnum.esriSpatialRelContains : Return Operate(q, s, Function(a, b) a.Contains(b))
            End Select
            Return Operate(q, s, Function(a, b) a.Intersects(b))
        End Function

        ''' <summary>The stand-in kind of an NTS geometry.</summary>
        Public Function KindOf(ByVal g As Nts.Geometry) As esriGeometryType
            If TypeOf g Is Nts.Point Then Return esriGeometryType.esriGeometryPoint
            If TypeOf g Is Nts.MultiPoint Then Return esriGeometryType.esriGeometryMultipoint
            Select Case g.Dimension
                Case Nts.Dimension.Surface : Return esriGeometryType.esriGeometryPolygon
                Case Nts.Dimension.Curve : Return esriGeometryType.esriGeometryPolyline
                Case Nts.Dimension.Point : Return esriGeometryType.esriGeometryMultipoint
            End Select
            Return esriGeometryType.esriGeometryPolygon
        End Function

        ''' <summary>The NTS coordinate of a point (with its Z when z).</summary>
        Public Function Coordinate(ByVal p As IPoint, ByVal z As Boolean) As Nts.Coordinate
            If z Then Return New Nts.CoordinateZ(p.X, p.Y, p.Z)
            Return New Nts.Coordinate(p.X, p.Y)
        End Function

        ''' <summary>A stand-in point at an NTS coordinate (Z 0 where the coordinate has none).</summary>
        Public Function PointOf(ByVal c As Nts.Coordinate) As IPoint
            Dim p As New PointClass()
            SetPoint(p, c)
            Return p
        End Function

        Private Sub SetPoint(ByVal p As IPoint, ByVal c As Nts.Coordinate)
            p.PutCoords(c.X, c.Y)
            p.Z = If(Double.IsNaN(c.Z), 0, c.Z)
        End Sub

        ''' <summary>A ring of an NTS polygon as a stand-in ring, turned clockwise for an outer ring
        ''' and counterclockwise for a hole (a multipatch keeps the order given).</summary>
        Private Function RingOf(ByVal ring As Nts.LineString, ByVal outer As Boolean, ByVal zAware As Boolean, ByVal keepOrder As Boolean) As RingClass
            Dim cs As Nts.Coordinate() = ring.Coordinates
            If Not keepOrder AndAlso cs.Length >= 4 AndAlso NetTopologySuite.Algorithm.Orientation.IsCCW(cs) = outer Then cs = cs.Reverse().ToArray()
            Dim r As New RingClass() With {.ZAware = zAware}
            r.Pts.AddRange(cs.Select(AddressOf PointOf))
            Return r
        End Function

        ''' <summary>The simple parts of an NTS geometry (collections flattened).</summary>
        Private Iterator Function Components(ByVal g As Nts.Geometry) As IEnumerable(Of Nts.Geometry)
            If TypeOf g Is Nts.GeometryCollection Then
                For i As Integer = 0 To g.NumGeometries - 1
                    For Each c As Nts.Geometry In Components(g.GetGeometryN(i))
                        Yield c
                    Next
                Next
            Else
                Yield g
            End If
        End Function

        ''' <summary>Runs an NTS operation; where an input is not valid (a ring crossing itself) and
        ''' the operation fails, runs it again on the inputs made valid.</summary>
        Public Function Operate(Of T)(ByVal a As Nts.Geometry, ByVal b As Nts.Geometry, ByVal op As Func(Of Nts.Geometry, Nts.Geometry, T)) As T
            Try
                Return op(a, b)
            Catch ex As Nts.TopologyException
                Return op(MakeValid(a), If(b Is Nothing, Nothing, MakeValid(b)))
            End Try
        End Function

        Private Function MakeValid(ByVal g As Nts.Geometry) As Nts.Geometry
            Return NetTopologySuite.Geometries.Utilities.GeometryFixer.Fix(g)
        End Function

        ''' <summary>The number of units per map unit of a spatial reference's XY resolution (0 when
        ''' it has none).</summary>
        Friend Function ResolutionScale(ByVal sr As ISpatialReference) As Double
            If sr Is Nothing Then Return 0
            Dim fx, fy, units As Double
            sr.GetFalseOriginAndUnits(fx, fy, units)
            Return units
        End Function

    End Module

End Namespace
