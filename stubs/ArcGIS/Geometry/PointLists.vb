' Stand-in for the host's point-list geometry coclasses (ESRI.ArcGIS.Geometry): multipoints, the
' parts of the others (paths, rings, triangle strips) and the multi-part geometries made of them
' (polylines, multipatches; polygons beside in Polygon.vb), with their point collections, parts,
' curves and Z awareness.
Imports Nts = NetTopologySuite.Geometries

Namespace ESRI.ArcGIS.Geometry

    ''' <summary>A list of points in order: a multipoint or one part of a multi-part geometry. A
    ''' point handed to AddPoint is copied, as the host does; Point(i) gives a copy.</summary>
    Public MustInherit Class PointSequence
        Inherits GeometryBase
        Implements IPointCollection

        Friend ReadOnly Pts As New List(Of IPoint)

        Public Overrides ReadOnly Property IsEmpty As Boolean
            Get
                Return Pts.Count = 0
            End Get
        End Property

        Public Overrides Sub SetEmpty()
            Pts.Clear()
        End Sub

        Public ReadOnly Property PointCount As Integer Implements IPointCollection.PointCount
            Get
                Return Pts.Count
            End Get
        End Property

        Public ReadOnly Property Point(ByVal index As Integer) As IPoint Implements IPointCollection.Point
            Get
                Return CopyPoint(Pts(index))
            End Get
        End Property

        ''' <summary>Adds a copy of the point at the end, or before / after the index given.</summary>
        Public Sub AddPoint(ByVal inPoint As IPoint, Optional ByRef before As Object = Nothing, Optional ByRef after As Object = Nothing) Implements IPointCollection.AddPoint
            Pts.Insert(InsertIndex(before, after, Pts.Count), CopyPoint(inPoint))
        End Sub

        Public Sub RemovePoints(ByVal index As Integer, ByVal count As Integer) Implements IPointCollection.RemovePoints
            Pts.RemoveRange(index, count)
        End Sub

        ''' <summary>Where AddPoint / AddGeometry puts a new item: before or after the given index
        ''' when one is given (a missing argument is Nothing or Type.Missing), else at the end.</summary>
        Friend Shared Function InsertIndex(ByVal before As Object, ByVal after As Object, ByVal count As Integer) As Integer
            If IsIndex(before) Then Return CInt(before)
            If IsIndex(after) Then Return CInt(after) + 1
            Return count
        End Function

        Private Shared Function IsIndex(ByVal o As Object) As Boolean
            Return o IsNot Nothing AndAlso TypeOf o IsNot Reflection.Missing AndAlso IsNumeric(o)
        End Function

        Friend Overrides Function Vertices() As IEnumerable(Of IPoint)
            Return Pts
        End Function

        ''' <summary>The coordinates, closed when asked (a ring's).</summary>
        Friend Function Coordinates(ByVal z As Boolean, ByVal closed As Boolean) As Nts.Coordinate()
            Dim cs As List(Of Nts.Coordinate) = Pts.Select(Function(p) NtsGeometry.Coordinate(p, z)).ToList()
            If closed AndAlso cs.Count > 0 AndAlso Not cs(0).Equals2D(cs(cs.Count - 1)) Then cs.Add(cs(0).Copy())
            Return cs.ToArray()
        End Function

        Protected Overrides Function CopyShape() As GeometryBase
            Dim c As PointSequence = CType(Activator.CreateInstance(Me.GetType()), PointSequence)
            c.TakeShape(Me)
            Return c
        End Function

        Protected Overrides Sub TakeShape(ByVal other As GeometryBase)
            Dim src As List(Of IPoint) = CType(other, PointSequence).Pts.Select(AddressOf CopyPoint).ToList()
            Pts.Clear()
            Pts.AddRange(src)
        End Sub
    End Class

    ''' <summary>A multipoint holds its points in order.</summary>
    Partial Public Class Multipoint
        Inherits PointSequence

        Public Overrides ReadOnly Property GeometryType As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryMultipoint
            End Get
        End Property

        Friend Overrides Function ToNtsGeometry() As Nts.Geometry
            Return NtsGeometry.Factory.CreateMultiPointFromCoords(Coordinates(ZAware, False))
        End Function
    End Class

    Partial Public Class MultipointClass
        Inherits Multipoint
    End Class

    ''' <summary>A part that is a curve (a path of a polyline, a ring of a polygon): its length,
    ''' end points, nearest point and sub-curves.</summary>
    Public MustInherit Class CurvePart
        Inherits PointSequence
        Implements ICurve

        Protected MustOverride ReadOnly Property Closed As Boolean

        Friend Function Line(ByVal z As Boolean) As Nts.LineString
            Dim cs As Nts.Coordinate() = Coordinates(z, Closed)
            If cs.Length < 2 Then Return NtsGeometry.Factory.CreateLineString()
            Return NtsGeometry.Factory.CreateLineString(cs)
        End Function

        Public ReadOnly Property Length As Double Implements ICurve.Length
            Get
                Return Line(False).Length
            End Get
        End Property

        Public ReadOnly Property FromPoint As IPoint Implements ICurve.FromPoint
            Get
                Return If(Pts.Count = 0, New PointClass(), CopyPoint(Pts(0)))
            End Get
        End Property

        Public ReadOnly Property ToPoint As IPoint Implements ICurve.ToPoint
            Get
                Return If(Pts.Count = 0, New PointClass(), CopyPoint(If(Closed, Pts(0), Pts(Pts.Count - 1))))
            End Get
        End Property

        Public Sub QueryPointAndDistance(ByVal extension As esriSegmentExtension, ByVal inPoint As IPoint, ByVal asRatio As Boolean, ByVal outPoint As IPoint, ByRef distanceAlongCurve As Double, ByRef distanceFromCurve As Double, ByRef bRightSide As Boolean) Implements ICurve.QueryPointAndDistance
            ' The extension argument is ignored here, so an input point beyond either end is
            ' always measured to the part's nearest end; ArcObjects extends the curve past its
            ' ends when an extension other than esriNoExtension is asked for.
            Curves.QueryPointAndDistance({Line(True)}, inPoint, asRatio, outPoint, distanceAlongCurve, distanceFromCurve, bRightSide)
        End Sub

        Public Sub GetSubcurve(ByVal fromDistance As Double, ByVal toDistance As Double, ByVal asRatio As Boolean, ByRef outSubcurve As ICurve) Implements ICurve.GetSubcurve
            outSubcurve = Curves.Subcurve({Line(True)}, fromDistance, toDistance, asRatio, True, SpatialReference)
        End Sub
    End Class

    ''' <summary>A path: one part of a polyline.</summary>
    Partial Public Class PathClass
        Inherits CurvePart

        Protected Overrides ReadOnly Property Closed As Boolean = False

        Public Overrides ReadOnly Property GeometryType As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryPath
            End Get
        End Property

        Friend Overrides Function ToNtsGeometry() As Nts.Geometry
            Return Line(ZAware)
        End Function
    End Class

    ''' <summary>A ring: one part of a polygon or multipatch, closed whether or not its last point
    ''' repeats its first.</summary>
    Partial Public Class RingClass
        Inherits CurvePart
        Implements IRing

        Protected Overrides ReadOnly Property Closed As Boolean = True

        Public Overrides ReadOnly Property GeometryType As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryRing
            End Get
        End Property

        ''' <summary>The ring's signed area by the shoelace formula: positive when clockwise.</summary>
        Friend ReadOnly Property SignedArea As Double
            Get
                Dim a As Double = 0
                For i As Integer = 0 To Pts.Count - 1
                    Dim p As IPoint = Pts(i), q As IPoint = Pts((i + 1) Mod Pts.Count)
                    a += p.X * q.Y - q.X * p.Y
                Next
                Return -a / 2
            End Get
        End Property

        Friend Overrides Function ToNtsGeometry() As Nts.Geometry
            Dim cs As Nts.Coordinate() = Coordinates(ZAware, True)
            If cs.Length < 4 Then Return NtsGeometry.Factory.CreatePolygon()
            Return NtsGeometry.Factory.CreatePolygon(cs)
        End Function
    End Class

    ''' <summary>A triangle strip of a multipatch: each three points in a row make a triangle.</summary>
    Partial Public Class TriangleStripClass
        Inherits PointSequence

        Public Overrides ReadOnly Property GeometryType As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryTriangleStrip
            End Get
        End Property

        Public Sub New()
            ZAware = True
        End Sub

        Friend Function Triangles(ByVal z As Boolean) As IEnumerable(Of Nts.Polygon)
            Dim cs As Nts.Coordinate() = Coordinates(z, False)
            Return Enumerable.Range(0, Math.Max(0, cs.Length - 2)).Select(Function(i) NtsGeometry.Factory.CreatePolygon({cs(i), cs(i + 1), cs(i + 2), cs(i).Copy()}))
        End Function

        Friend Overrides Function ToNtsGeometry() As Nts.Geometry
            Return NtsGeometry.Factory.CreateMultiPolygon(Triangles(ZAware).ToArray())
        End Function
    End Class

    ''' <summary>What the multi-part geometries share: their parts (IGeometryCollection) and all
    ''' their points in part order (IPointCollection; AddPoint goes to the last part).</summary>
    Public MustInherit Class PointListGeometry
        Inherits GeometryBase
        Implements IPointCollection, IGeometryCollection

        Friend ReadOnly Parts As New List(Of PointSequence)

        ''' <summary>A new empty part of the kind this geometry holds.</summary>
        Protected MustOverride Function NewPart() As PointSequence

        ''' <summary>The part to hold for a geometry handed to AddGeometry: itself when it is of
        ''' the kind held, else a new part with copies of its points.</summary>
        Protected Overridable Function AsPart(ByVal g As IGeometry) As PointSequence
            Dim part As PointSequence = NewPart()
            If part.GetType() Is g.GetType() Then Return CType(g, PointSequence)
            Dim pc As IPointCollection = TryCast(g, IPointCollection)
            If pc Is Nothing AndAlso TypeOf g Is IPoint Then part.Pts.Add(CopyPoint(CType(g, IPoint)))
            If pc IsNot Nothing Then
                For i As Integer = 0 To pc.PointCount - 1
                    part.Pts.Add(CopyPoint(pc.Point(i)))
                Next
            End If
            Return part
        End Function

        Public Overrides ReadOnly Property IsEmpty As Boolean
            Get
                Return Parts.All(Function(p) p.Pts.Count = 0)
            End Get
        End Property

        Public Overrides Sub SetEmpty()
            Parts.Clear()
        End Sub

        Friend Overrides Function Vertices() As IEnumerable(Of IPoint)
            Return Parts.SelectMany(Function(p) p.Pts)
        End Function

        Public ReadOnly Property PointCount As Integer Implements IPointCollection.PointCount
            Get
                Return Parts.Sum(Function(p) p.Pts.Count)
            End Get
        End Property

        Public ReadOnly Property Point(ByVal index As Integer) As IPoint Implements IPointCollection.Point
            Get
                Dim part As PointSequence = Nothing, i As Integer = Locate(index, part)
                Return CopyPoint(part.Pts(i))
            End Get
        End Property

        Public Sub AddPoint(ByVal inPoint As IPoint, Optional ByRef before As Object = Nothing, Optional ByRef after As Object = Nothing) Implements IPointCollection.AddPoint
            If Parts.Count = 0 Then Parts.Add(NewPart())
            Dim last As PointSequence = Parts(Parts.Count - 1)
            Dim offset As Integer = PointCount - last.Pts.Count
            Dim at As Integer = PointSequence.InsertIndex(before, after, PointCount)
            If at >= offset Then
                last.Pts.Insert(at - offset, CopyPoint(inPoint))
            Else
                Dim part As PointSequence = Nothing, i As Integer = Locate(at, part)
                part.Pts.Insert(i, CopyPoint(inPoint))
            End If
        End Sub

        Public Sub RemovePoints(ByVal index As Integer, ByVal count As Integer) Implements IPointCollection.RemovePoints
            For n As Integer = 1 To count
                Dim part As PointSequence = Nothing, i As Integer = Locate(index, part)
                part.Pts.RemoveAt(i)
            Next
        End Sub

        ''' <summary>The part holding the point at a flat index, and the index within it.</summary>
        Private Function Locate(ByVal index As Integer, ByRef part As PointSequence) As Integer
            For Each p As PointSequence In Parts
                If index < p.Pts.Count Then
                    part = p
                    Return index
                End If
                index -= p.Pts.Count
            Next
            Throw New ArgumentOutOfRangeException("index")
        End Function

        Public ReadOnly Property GeometryCount As Integer Implements IGeometryCollection.GeometryCount
            Get
                Return Parts.Count
            End Get
        End Property

        ''' <summary>The part itself (changing it changes this geometry).</summary>
        Public ReadOnly Property Geometry(ByVal index As Integer) As IGeometry Implements IGeometryCollection.Geometry
            Get
                Return Parts(index)
            End Get
        End Property

        Public Sub AddGeometry(ByVal inGeometry As IGeometry, Optional ByRef before As Object = Nothing, Optional ByRef after As Object = Nothing) Implements IGeometryCollection.AddGeometry
            Dim part As PointSequence = AsPart(inGeometry)
            part.ZAware = ZAware
            Parts.Insert(PointSequence.InsertIndex(before, after, Parts.Count), part)
        End Sub

        Public Sub RemoveGeometries(ByVal index As Integer, ByVal count As Integer) Implements IGeometryCollection.RemoveGeometries
            Parts.RemoveRange(index, count)
        End Sub

        Public Overrides Property ZAware As Boolean
            Get
                Return MyBase.ZAware
            End Get
            Set(ByVal value As Boolean)
                MyBase.ZAware = value
                For Each p As PointSequence In Parts
                    p.ZAware = value
                Next
            End Set
        End Property

        ''' <summary>The parts as lines (a ring's closed), for the curve operations.</summary>
        Friend Function Lines(ByVal z As Boolean) As Nts.LineString()
            Return Parts.OfType(Of CurvePart)().Select(Function(p) p.Line(z)).Where(Function(l) Not l.IsEmpty).ToArray()
        End Function

        Protected Overrides Function CopyShape() As GeometryBase
            Dim c As PointListGeometry = CType(Activator.CreateInstance(Me.GetType()), PointListGeometry)
            c.TakeShape(Me)
            Return c
        End Function

        Protected Overrides Sub TakeShape(ByVal other As GeometryBase)
            Dim src As List(Of PointSequence) = CType(other, PointListGeometry).Parts.Select(Function(p) CType(CType(p, esriSystem.IClone).Clone(), PointSequence)).ToList()
            Parts.Clear()
            Parts.AddRange(src)
        End Sub

        ' --- the curve members of polylines and polygons (ICurve) ---

        Public ReadOnly Property Length As Double
            Get
                Return Lines(False).Sum(Function(l) l.Length)
            End Get
        End Property

        Public ReadOnly Property FromPoint As IPoint
            Get
                Dim c As CurvePart = Parts.OfType(Of CurvePart)().FirstOrDefault(Function(p) p.Pts.Count > 0)
                Return If(c Is Nothing, New PointClass(), c.FromPoint)
            End Get
        End Property

        Public ReadOnly Property ToPoint As IPoint
            Get
                Dim c As CurvePart = Parts.OfType(Of CurvePart)().LastOrDefault(Function(p) p.Pts.Count > 0)
                Return If(c Is Nothing, New PointClass(), c.ToPoint)
            End Get
        End Property

        Public Sub QueryPointAndDistance(ByVal extension As esriSegmentExtension, ByVal inPoint As IPoint, ByVal asRatio As Boolean, ByVal outPoint As IPoint, ByRef distanceAlongCurve As Double, ByRef distanceFromCurve As Double, ByRef bRightSide As Boolean)
            ' The extension argument is ignored here too, so every part is measured without
            ' extending past its ends, unlike ArcObjects, which extends the curve when an
            ' extension other than esriNoExtension is given.
            Curves.QueryPointAndDistance(Lines(True), inPoint, asRatio, outPoint, distanceAlongCurve, distanceFromCurve, bRightSide)
        End Sub

        Public Sub GetSubcurve(ByVal fromDistance As Double, ByVal toDistance As Double, ByVal asRatio As Boolean, ByRef outSubcurve As ICurve)
            outSubcurve = Curves.Subcurve(Lines(True), fromDistance, toDistance, asRatio, ZAware, SpatialReference)
        End Sub
    End Class

    ''' <summary>A polyline: its paths.</summary>
    Partial Public Class PolylineClass
        Inherits PointListGeometry
        Implements IPolyline

        Public Overrides ReadOnly Property GeometryType As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryPolyline
            End Get
        End Property

        Protected Overrides Function NewPart() As PointSequence
            Return New PathClass() With {.ZAware = ZAware}
        End Function

        Friend Overrides Function ToNtsGeometry() As Nts.Geometry
            Dim ls As Nts.LineString() = Lines(ZAware)
            If ls.Length = 1 Then Return ls(0)
            Return NtsGeometry.Factory.CreateMultiLineString(ls)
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

        Private Sub CurveQueryPointAndDistance(ByVal extension As esriSegmentExtension, ByVal inPoint As IPoint, ByVal asRatio As Boolean, ByVal outPoint As IPoint, ByRef distanceAlongCurve As Double, ByRef distanceFromCurve As Double, ByRef bRightSide As Boolean) Implements ICurve.QueryPointAndDistance
            QueryPointAndDistance(extension, inPoint, asRatio, outPoint, distanceAlongCurve, distanceFromCurve, bRightSide)
        End Sub

        Private Sub CurveGetSubcurve(ByVal fromDistance As Double, ByVal toDistance As Double, ByVal asRatio As Boolean, ByRef outSubcurve As ICurve) Implements ICurve.GetSubcurve
            GetSubcurve(fromDistance, toDistance, asRatio, outSubcurve)
        End Sub
    End Class

    ''' <summary>A multipatch as the callers build it: its parts (triangle strips, rings) with Z.</summary>
    Partial Public Class MultiPatchClass
        Inherits PointListGeometry
        Implements IMultiPatch

        Public Sub New()
            ZAware = True
        End Sub

        Public Overrides ReadOnly Property GeometryType As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryMultiPatch
            End Get
        End Property

        Protected Overrides Function NewPart() As PointSequence
            Return New RingClass() With {.ZAware = ZAware}
        End Function

        ''' <summary>A multipatch keeps any part it is given as it is.</summary>
        Protected Overrides Function AsPart(ByVal g As IGeometry) As PointSequence
            If TypeOf g Is PointSequence AndAlso TypeOf g IsNot Multipoint Then Return CType(g, PointSequence)
            Return MyBase.AsPart(g)
        End Function

        ''' <summary>Its rings and triangles as one multipolygon.</summary>
        Friend Overrides Function ToNtsGeometry() As Nts.Geometry
            Dim polys As New List(Of Nts.Polygon)
            For Each p As PointSequence In Parts
                If TypeOf p Is TriangleStripClass Then
                    polys.AddRange(CType(p, TriangleStripClass).Triangles(ZAware))
                Else
                    Dim cs As Nts.Coordinate() = p.Coordinates(ZAware, True)
                    If cs.Length >= 4 Then polys.Add(NtsGeometry.Factory.CreatePolygon(cs))
                End If
            Next
            Return NtsGeometry.Factory.CreateMultiPolygon(polys.ToArray())
        End Function
    End Class

End Namespace
