' Stand-in for the host's geometry contracts (ESRI.ArcGIS.Geometry) as the groundwater part calls
' them, and the plain coclasses it creates: points, envelopes, point collections, multipatches.
Imports ESRI.ArcGIS.esriSystem

Namespace ESRI.ArcGIS.Geometry

    Public Structure WKSPointZ
        Public X As Double
        Public Y As Double
        Public Z As Double
    End Structure

    Partial Public Interface IGeometry
        Sub Project(ByVal newReferenceSystem As ISpatialReference)
    End Interface

    Partial Public Interface IZAware
        Property ZAware As Boolean
    End Interface

    Partial Public Interface ISpatialReference
        Sub GetDomain(<Runtime.InteropServices.Out> ByRef XMin As Double, <Runtime.InteropServices.Out> ByRef XMax As Double, <Runtime.InteropServices.Out> ByRef YMin As Double, <Runtime.InteropServices.Out> ByRef YMax As Double)
    End Interface

    ''' <summary>A pair of numbers (a cell size, a corner) as plain state.</summary>
    Partial Public Class PntClass
        Implements IPnt
        Public Property X As Double Implements IPnt.X
        Public Property Y As Double Implements IPnt.Y
    End Class

End Namespace

Namespace ESRI.ArcGIS.Geometry

    Partial Public Interface IMultiPatch
        Inherits IGeometry
    End Interface

    ''' <summary>A point is Z aware where the code asks; projecting keeps the coordinates, as
    ''' spatial references are plain names here.</summary>
    Partial Public Class Point
        Implements IZAware

        Public Property ZAware As Boolean Implements IZAware.ZAware

        Public Sub Project(ByVal newReferenceSystem As ISpatialReference) Implements IGeometry.Project
            SpatialReference = newReferenceSystem
        End Sub
    End Class

    Partial Public Class Polygon
        Public Sub Project(ByVal newReferenceSystem As ISpatialReference) Implements IGeometry.Project
            SpatialReference = newReferenceSystem
        End Sub
    End Class

    Partial Public Class EnvelopeClass
        Public Sub Project(ByVal newReferenceSystem As ISpatialReference) Implements IGeometry.Project
            SpatialReference = newReferenceSystem
        End Sub
    End Class

    Partial Public Class Multipoint
        Public Sub Project(ByVal newReferenceSystem As ISpatialReference) Implements IGeometry.Project
            SpatialReference = newReferenceSystem
        End Sub
    End Class

    ''' <summary>What the point-list geometries share: their points, parts and Z awareness.</summary>
    Partial Public MustInherit Class PointListGeometry
        Implements IGeometry, IPointCollection, IGeometryCollection, IZAware

        Protected ReadOnly Points As New List(Of IPoint)
        Protected ReadOnly Parts As New List(Of IGeometry)

        Protected MustOverride ReadOnly Property Kind As esriGeometryType

        Public Property ZAware As Boolean Implements IZAware.ZAware
        Public Property SpatialReference As ISpatialReference Implements IGeometry.SpatialReference

        Public ReadOnly Property GeometryType As esriGeometryType Implements IGeometry.GeometryType
            Get
                Return Kind
            End Get
        End Property

        Public ReadOnly Property Envelope As IEnvelope Implements IGeometry.Envelope
            Get
                Dim all As List(Of IPoint) = Points.Concat(Parts.OfType(Of PointListGeometry)().SelectMany(Function(p) p.Points)).ToList()
                If all.Count = 0 Then Return New EnvelopeClass() With {.XMin = 0, .XMax = -1, .YMin = 0, .YMax = -1}
                Return New EnvelopeClass() With {.XMin = all.Min(Function(p) p.X), .XMax = all.Max(Function(p) p.X), .YMin = all.Min(Function(p) p.Y), .YMax = all.Max(Function(p) p.Y), .SpatialReference = SpatialReference}
            End Get
        End Property

        Public ReadOnly Property IsEmpty As Boolean Implements IGeometry.IsEmpty
            Get
                Return Points.Count = 0 AndAlso Parts.Count = 0
            End Get
        End Property

        Public Sub Project(ByVal newReferenceSystem As ISpatialReference) Implements IGeometry.Project
            SpatialReference = newReferenceSystem
        End Sub

        Public ReadOnly Property PointCount As Integer Implements IPointCollection.PointCount
            Get
                Return Points.Count
            End Get
        End Property

        Public ReadOnly Property Point(ByVal i As Integer) As IPoint Implements IPointCollection.Point
            Get
                Return Points(i)
            End Get
        End Property

        Public Sub SetEmpty() Implements IGeometry.SetEmpty
            Points.Clear()
            Parts.Clear()
        End Sub

        Public Sub AddPoint(ByVal inPoint As IPoint, Optional ByRef before As Object = Nothing, Optional ByRef after As Object = Nothing) Implements IPointCollection.AddPoint
            Points.Add(inPoint)
        End Sub

        Public Sub RemovePoints(ByVal index As Integer, ByVal count As Integer) Implements IPointCollection.RemovePoints
            Points.RemoveRange(index, count)
        End Sub

        Public ReadOnly Property Geometry(ByVal index As Integer) As IGeometry Implements IGeometryCollection.Geometry
            Get
                Return Parts(index)
            End Get
        End Property

        Public Sub RemoveGeometries(ByVal index As Integer, ByVal count As Integer) Implements IGeometryCollection.RemoveGeometries
            Parts.RemoveRange(index, count)
        End Sub

        Public ReadOnly Property GeometryCount As Integer Implements IGeometryCollection.GeometryCount
            Get
                Return Parts.Count
            End Get
        End Property

        Public Sub AddGeometry(ByVal inGeometry As IGeometry, Optional ByRef before As Object = Nothing, Optional ByRef after As Object = Nothing) Implements IGeometryCollection.AddGeometry
            Parts.Add(inGeometry)
        End Sub
    End Class

    Partial Public Class PolylineClass
        Inherits PointListGeometry
        Implements IPolyline
        Protected Overrides ReadOnly Property Kind As esriGeometryType = esriGeometryType.esriGeometryPolyline

        Public ReadOnly Property Length As Double Implements ICurve.Length
            Get
                Dim l As Double = 0
                For i As Integer = 1 To Points.Count - 1
                    l += Math.Sqrt((Points(i).X - Points(i - 1).X) ^ 2 + (Points(i).Y - Points(i - 1).Y) ^ 2)
                Next
                Return l
            End Get
        End Property

        Public ReadOnly Property FromPoint As IPoint Implements ICurve.FromPoint
            Get
                Return If(Points.Count = 0, Nothing, Points(0))
            End Get
        End Property

        Public ReadOnly Property ToPoint As IPoint Implements ICurve.ToPoint
            Get
                Return If(Points.Count = 0, Nothing, Points(Points.Count - 1))
            End Get
        End Property

        Public Sub QueryPointAndDistance(ByVal extension As esriSegmentExtension, ByVal inPoint As IPoint, ByVal asRatio As Boolean, ByVal outPoint As IPoint, ByRef distanceAlongCurve As Double, ByRef distanceFromCurve As Double, ByRef bRightSide As Boolean) Implements ICurve.QueryPointAndDistance
            Throw New NotImplementedException()
        End Sub

        Public Sub GetSubcurve(ByVal fromDistance As Double, ByVal toDistance As Double, ByVal asRatio As Boolean, ByRef outSubcurve As ICurve) Implements ICurve.GetSubcurve
            Throw New NotImplementedException()
        End Sub
    End Class

    Partial Public Class TriangleStripClass
        Inherits PointListGeometry
        Protected Overrides ReadOnly Property Kind As esriGeometryType = esriGeometryType.esriGeometryTriangleStrip
    End Class

    Partial Public Class MultiPatchClass
        Inherits PointListGeometry
        Implements IMultiPatch
        Protected Overrides ReadOnly Property Kind As esriGeometryType = esriGeometryType.esriGeometryMultiPatch
    End Class

End Namespace
