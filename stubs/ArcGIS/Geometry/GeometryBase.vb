' Stand-in for what every geometry coclass of the host's geometry library (ESRI.ArcGIS.Geometry)
' shares: spatial reference, Z awareness, envelope, copies, and the relational and topological
' operators, computed with NetTopologySuite on the geometry's coordinates.
Imports ESRI.ArcGIS.esriSystem
Imports Nts = NetTopologySuite.Geometries

Namespace ESRI.ArcGIS.Geometry

    ''' <summary>The common state and operators of the stand-in geometries.</summary>
    Public MustInherit Class GeometryBase
        Implements IGeometry, IZAware, IClone, IRelationalOperator, ITopologicalOperator2

        Public Property SpatialReference As ISpatialReference Implements IGeometry.SpatialReference
        Public Overridable Property ZAware As Boolean Implements IZAware.ZAware
        Public Property IsKnownSimple As Boolean Implements ITopologicalOperator.IsKnownSimple

        Public MustOverride ReadOnly Property GeometryType As esriGeometryType Implements IGeometry.GeometryType
        Public MustOverride ReadOnly Property IsEmpty As Boolean Implements IGeometry.IsEmpty
        Public MustOverride Sub SetEmpty() Implements IGeometry.SetEmpty

        ''' <summary>Every vertex, for the envelope.</summary>
        Friend MustOverride Function Vertices() As IEnumerable(Of IPoint)

        ''' <summary>The geometry as an NTS geometry (Z in the coordinates where Z aware).</summary>
        Friend MustOverride Function ToNtsGeometry() As Nts.Geometry

        ''' <summary>A new geometry of the same kind holding copies of this one's vertices.</summary>
        Protected MustOverride Function CopyShape() As GeometryBase

        ''' <summary>Takes over the vertices of a geometry of the same kind (Simplify, Clip).</summary>
        Protected MustOverride Sub TakeShape(ByVal other As GeometryBase)

        Public Overridable ReadOnly Property Envelope As IEnvelope Implements IGeometry.Envelope
            Get
                Dim e As New EnvelopeClass() With {.SpatialReference = SpatialReference, .ZAware = ZAware}
                Dim pts As List(Of IPoint) = Vertices().ToList()
                If pts.Count = 0 Then
                    e.SetEmpty()
                Else
                    e.PutCoords(pts.Min(Function(p) p.X), pts.Min(Function(p) p.Y), pts.Max(Function(p) p.X), pts.Max(Function(p) p.Y))
                    If ZAware Then
                        e.ZMin = pts.Min(Function(p) p.Z)
                        e.ZMax = pts.Max(Function(p) p.Z)
                    End If
                End If
                Return e
            End Get
        End Property

        ''' <summary>Projecting keeps the coordinates: spatial references are plain names here.</summary>
        Public Sub Project(ByVal newReferenceSystem As ISpatialReference) Implements IGeometry.Project
            SpatialReference = newReferenceSystem
        End Sub

        Public Function Clone() As IClone Implements IClone.Clone
            Dim c As GeometryBase = CopyShape()
            c.SpatialReference = SpatialReference
            c.ZAware = ZAware
            c.IsKnownSimple = IsKnownSimple
            Return c
        End Function

        ' --- relational operators ---

        Public Function Contains(ByVal other As IGeometry) As Boolean Implements IRelationalOperator.Contains
            Return Relate(other, Function(a, b) a.Contains(b))
        End Function

        Private Function Relate(ByVal other As IGeometry, ByVal test As Func(Of Nts.Geometry, Nts.Geometry, Boolean)) As Boolean
            Return NtsGeometry.Operate(ToNtsGeometry(), NtsGeometry.ToNts(other), test)
        End Function

        ' --- topological operators ---

        ''' <summary>Makes the geometry simple in place: rings closed and oriented (outer rings
        ''' clockwise, holes counterclockwise), self-intersections resolved, repeated vertices
        ''' dropped, polygon coordinates snapped to the spatial reference's resolution.</summary>
        Public Overridable Sub Simplify() Implements ITopologicalOperator.Simplify
            Dim g As Nts.Geometry = NetTopologySuite.Geometries.Utilities.GeometryFixer.Fix(ToNtsGeometry())
            Dim scale As Double = NtsGeometry.ResolutionScale(SpatialReference)
            If scale > 0 AndAlso g.Dimension = Nts.Dimension.Surface Then
                g = NetTopologySuite.Precision.GeometryPrecisionReducer.Reduce(g, New Nts.PrecisionModel(scale))
            End If
            TakeShape(NtsGeometry.FromNts(g, GeometryType, ZAware))
            IsKnownSimple = True
        End Sub

        Public Function Buffer(ByVal distance As Double) As IGeometry Implements ITopologicalOperator.Buffer
            Return Result(NtsGeometry.Operate(ToNtsGeometry(), Nothing, Function(a, b) a.Buffer(distance)), esriGeometryType.esriGeometryPolygon)
        End Function

        ''' <summary>The shared part of both geometries in the dimension asked for: areas (2), lines
        ''' (1; two areas give their shared boundary) or points (0; a point when either input is a
        ''' point, else a multipoint of where the outlines meet).</summary>
        Public Function Intersect(ByVal other As IGeometry, ByVal resultDimension As esriGeometryDimension) As IGeometry Implements ITopologicalOperator.Intersect
            Dim a As Nts.Geometry = ToNtsGeometry(), b As Nts.Geometry = NtsGeometry.ToNts(other)
            Dim kind As esriGeometryType
            Select Case resultDimension
                Case esriGeometryDimension.esriGeometry0Dimension
                    If TypeOf Me Is IPoint OrElse TypeOf other Is IPoint Then
                        kind = esriGeometryType.esriGeometryPoint
                    Else
                        kind = esriGeometryType.esriGeometryMultipoint
                        If a.Dimension = Nts.Dimension.Surface Then a = a.Boundary
                        If b.Dimension = Nts.Dimension.Surface Then b = b.Boundary
                    End If
                Case esriGeometryDimension.esriGeometry1Dimension
                    kind = esriGeometryType.esriGeometryPolyline
                    If a.Dimension = Nts.Dimension.Surface AndAlso b.Dimension = Nts.Dimension.Surface Then
                        a = a.Boundary
                        b = b.Boundary
                    End If
                Case Else
                    kind = esriGeometryType.esriGeometryPolygon
            End Select
            Return Result(NtsGeometry.Operate(a, b, Function(x, y) x.Intersection(y)), kind)
        End Function

        Public Function Union(ByVal other As IGeometry) As IGeometry Implements ITopologicalOperator.Union
            Return Result(NtsGeometry.Operate(ToNtsGeometry(), NtsGeometry.ToNts(other), Function(a, b) a.Union(b)), OwnKind())
        End Function

        Public Function Difference(ByVal other As IGeometry) As IGeometry Implements ITopologicalOperator.Difference
            Return Result(NtsGeometry.Operate(ToNtsGeometry(), NtsGeometry.ToNts(other), Function(a, b) a.Difference(b)), OwnKind())
        End Function

        ''' <summary>The kind an overlay of this geometry keeps: a point's overlay gives a multipoint,
        ''' an envelope's a polygon.</summary>
        Private Function OwnKind() As esriGeometryType
            Select Case GeometryType
                Case esriGeometryType.esriGeometryPoint : Return esriGeometryType.esriGeometryMultipoint
                Case esriGeometryType.esriGeometryEnvelope, esriGeometryType.esriGeometryMultiPatch : Return esriGeometryType.esriGeometryPolygon
                Case esriGeometryType.esriGeometryPath, esriGeometryType.esriGeometryLine : Return esriGeometryType.esriGeometryPolyline
                Case esriGeometryType.esriGeometryRing : Return esriGeometryType.esriGeometryPolygon
            End Select
            Return GeometryType
        End Function

        Private Function Result(ByVal g As Nts.Geometry, ByVal kind As esriGeometryType) As IGeometry
            Dim r As IGeometry = NtsGeometry.FromNts(g, kind, ZAware)
            r.SpatialReference = SpatialReference
            Return r
        End Function

        ''' <summary>Copies of the given points (the host copies a point it is handed).</summary>
        Friend Shared Function CopyPoint(ByVal p As IPoint) As IPoint
            Dim c As New PointClass()
            If p.IsEmpty Then Return c
            c.PutCoords(p.X, p.Y)
            c.Z = p.Z
            c.M = p.M
            Return c
        End Function

    End Class

End Namespace
