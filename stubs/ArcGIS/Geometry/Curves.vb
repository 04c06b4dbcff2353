' Stand-in for the host's curve measuring (ESRI.ArcGIS.Geometry ICurve): the nearest point on a
' curve and the part of a curve between two distances, over its parts in order, with
' NetTopologySuite's linear referencing.
Imports NetTopologySuite.LinearReferencing
Imports Nts = NetTopologySuite.Geometries

Namespace ESRI.ArcGIS.Geometry

    Friend Module Curves

        ''' <summary>The point of the curve nearest to inPoint (into outPoint), its distance along
        ''' the curve (a ratio of the length when asRatio), its distance from inPoint and whether
        ''' inPoint lies right of the curve.</summary>
        Sub QueryPointAndDistance(ByVal lines As IList(Of Nts.LineString), ByVal inPoint As IPoint, ByVal asRatio As Boolean, ByVal outPoint As IPoint, ByRef distanceAlongCurve As Double, ByRef distanceFromCurve As Double, ByRef bRightSide As Boolean)
            Dim c As New Nts.Coordinate(inPoint.X, inPoint.Y)
            Dim best As Double = Double.MaxValue, offset As Double = 0, total As Double = lines.Sum(Function(l) l.Length)
            For Each l As Nts.LineString In lines
                Dim loc As LinearLocation = New LocationIndexedLine(l).Project(c)
                Dim nearest As Nts.Coordinate = loc.GetCoordinate(l)
                Dim d As Double = nearest.Distance(c)
                If d < best Then
                    best = d
                    distanceFromCurve = d
                    distanceAlongCurve = offset + New LengthIndexedLine(l).Project(c)
                    bRightSide = loc.GetSegment(l).OrientationIndex(c) < 0
                    If outPoint IsNot Nothing Then
                        outPoint.PutCoords(nearest.X, nearest.Y)
                        If Not Double.IsNaN(nearest.Z) Then outPoint.Z = nearest.Z
                    End If
                End If
                offset += l.Length
            Next
            If asRatio AndAlso total > 0 Then distanceAlongCurve /= total
        End Sub

        ''' <summary>The part of the curve from one distance along it to another (ratios of its
        ''' length when asRatio), as a polyline.</summary>
        Function Subcurve(ByVal lines As IList(Of Nts.LineString), ByVal fromDistance As Double, ByVal toDistance As Double, ByVal asRatio As Boolean, ByVal zAware As Boolean, ByVal sr As ISpatialReference) As ICurve
            Dim total As Double = lines.Sum(Function(l) l.Length)
            If asRatio Then
                fromDistance *= total
                toDistance *= total
            End If
            fromDistance = Math.Max(0, Math.Min(total, fromDistance))
            toDistance = Math.Max(fromDistance, Math.Min(total, toDistance))
            Dim pieces As New List(Of Nts.LineString), offset As Double = 0
            For Each l As Nts.LineString In lines
                If toDistance >= offset AndAlso fromDistance <= offset + l.Length Then
                    Dim piece As Nts.Geometry = New LengthIndexedLine(l).ExtractLine(Math.Max(0, fromDistance - offset), Math.Min(l.Length, toDistance - offset))
                    If TypeOf piece Is Nts.LineString AndAlso (piece.NumPoints >= 2 OrElse pieces.Count = 0) Then pieces.Add(CType(piece, Nts.LineString))
                End If
                offset += l.Length
            Next
            Dim r As New PolylineClass() With {.ZAware = zAware, .SpatialReference = sr}
            For Each piece As Nts.LineString In pieces
                Dim part As New PathClass() With {.ZAware = zAware}
                For Each c As Nts.Coordinate In piece.Coordinates
                    part.Pts.Add(NtsGeometry.PointOf(c))
                Next
                r.Parts.Add(part)
            Next
            Return r
        End Function

    End Module

End Namespace
