' Stand-in plumbing, not part of the host's libraries: geometries as well-known text, for the
' stand-in's plain data files, and as NetTopologySuite geometries for the operators.
Imports System.Globalization
Imports System.Text
Imports Nts = NetTopologySuite.Geometries

Namespace ESRI.ArcGIS.Geometry

    Public Module GeometryText

        ''' <summary>The geometry as WKT (POINT, MULTIPOINT, LINESTRING / MULTILINESTRING,
        ''' POLYGON / MULTIPOLYGON, with Z where the geometry is Z aware); empty text for Nothing.
        ''' Rings keep their vertex order; an envelope is written as its rectangle, a multipatch
        ''' as the MULTIPOLYGON Z of its rings and triangles.</summary>
        Public Function ToWkt(ByVal geometry As IGeometry) As String
            If geometry Is Nothing Then Return ""
            Dim za As IZAware = TryCast(geometry, IZAware)
            Dim z As Boolean = za IsNot Nothing AndAlso za.ZAware
            Dim g As Nts.Geometry = NtsGeometry.ToNts(geometry)
            If geometry.GeometryType = esriGeometryType.esriGeometryMultiPatch AndAlso TypeOf g IsNot Nts.MultiPolygon Then
                g = NtsGeometry.Factory.CreateMultiPolygon({CType(g, Nts.Polygon)})
            End If
            Dim sb As New StringBuilder()
            sb.Append(g.GeometryType.ToUpperInvariant())
            If z Then sb.Append(" Z")
            If g.IsEmpty Then Return sb.Append(" EMPTY").ToString()
            sb.Append(" "c)
            Select Case True
                Case TypeOf g Is Nts.Point : WriteCoordinates(sb, g.Coordinates, z)
                Case TypeOf g Is Nts.MultiPoint
                    WriteList(sb, Enumerable.Range(0, g.NumGeometries).Select(Function(i) g.GetGeometryN(i)), Sub(p) WriteCoordinates(sb, p.Coordinates, z))
                Case TypeOf g Is Nts.LineString : WriteCoordinates(sb, g.Coordinates, z)
                Case TypeOf g Is Nts.Polygon : WritePolygon(sb, CType(g, Nts.Polygon), z)
                Case TypeOf g Is Nts.MultiLineString
                    WriteList(sb, Enumerable.Range(0, g.NumGeometries).Select(Function(i) g.GetGeometryN(i)), Sub(l) WriteCoordinates(sb, l.Coordinates, z))
                Case TypeOf g Is Nts.MultiPolygon
                    WriteList(sb, Enumerable.Range(0, g.NumGeometries).Select(Function(i) g.GetGeometryN(i)), Sub(p) WritePolygon(sb, CType(p, Nts.Polygon), z))
            End Select
            Return sb.ToString()
        End Function

        Private Sub WritePolygon(ByVal sb As StringBuilder, ByVal p As Nts.Polygon, ByVal z As Boolean)
            WriteList(sb, {p.ExteriorRing}.Concat(p.InteriorRings), Sub(r) WriteCoordinates(sb, r.Coordinates, z))
        End Sub

        Private Sub WriteList(Of T)(ByVal sb As StringBuilder, ByVal items As IEnumerable(Of T), ByVal write As Action(Of T))
            sb.Append("("c)
            Dim first As Boolean = True
            For Each item As T In items
                If Not first Then sb.Append(", ")
                write(item)
                first = False
            Next
            sb.Append(")"c)
        End Sub

        Private Sub WriteCoordinates(ByVal sb As StringBuilder, ByVal cs As IEnumerable(Of Nts.Coordinate), ByVal z As Boolean)
            WriteList(sb, cs, Sub(c)
                                  sb.Append(Number(c.X)).Append(" "c).Append(Number(c.Y))
                                  If z Then sb.Append(" "c).Append(Number(If(Double.IsNaN(c.Z), 0, c.Z)))
                              End Sub)
        End Sub

        Private Function Number(ByVal v As Double) As String
            Return v.ToString("R", CultureInfo.InvariantCulture)
        End Function

        ''' <summary>The stand-in geometry of a WKT text; Nothing for empty text. Z aware where the
        ''' text gives Z; a polygon's outer rings are made clockwise and its holes counterclockwise,
        ''' as a stored shape's are.</summary>
        Public Function FromWkt(ByVal text As String) As IGeometry
            Return FromWkt(text, esriGeometryType.esriGeometryAny)
        End Function

        ''' <summary>The stand-in geometry of a WKT text as the kind given (a feature class's shape
        ''' type: a MULTIPOLYGON Z read as a multipatch keeps its rings as they are written).</summary>
        Public Function FromWkt(ByVal text As String, ByVal kind As esriGeometryType) As IGeometry
            If String.IsNullOrWhiteSpace(text) Then Return Nothing
            Dim g As Nts.Geometry = New NetTopologySuite.IO.WKTReader().Read(text)
            Dim z As Boolean = RegularExpressions.Regex.IsMatch(text, "^\s*[A-Za-z]+\s*ZM?\s*(\(|EMPTY)", RegularExpressions.RegexOptions.IgnoreCase) OrElse
                g.Coordinates.Any(Function(c) Not Double.IsNaN(c.Z))
            Return NtsGeometry.FromNts(g, kind, z)
        End Function

    End Module

End Namespace
