' Stand-in for the host's polygon coclass (ESRI.ArcGIS.Geometry): a ring of points built with
' AddPoint, with its area (signed: positive for a clockwise ring) and perimeter.
Imports ESRI.ArcGIS.esriSystem

Namespace ESRI.ArcGIS.Geometry

    Partial Public Class PolygonClass
        Implements IPolygon, IPointCollection, IGeometryCollection, IArea, ITopologicalOperator2, IClone

        Protected ReadOnly Points As New List(Of IPoint)

        Public Property SpatialReference As ISpatialReference Implements IGeometry.SpatialReference
        Public Property IsKnownSimple As Boolean Implements ITopologicalOperator.IsKnownSimple

        Public WriteOnly Property IsKnownSimple_2 As Boolean Implements ITopologicalOperator2.IsKnownSimple_2
            Set(ByVal value As Boolean)
                IsKnownSimple = value
            End Set
        End Property

        Public ReadOnly Property GeometryType As esriGeometryType Implements IGeometry.GeometryType
            Get
                Return esriGeometryType.esriGeometryPolygon
            End Get
        End Property

        Public ReadOnly Property IsEmpty As Boolean Implements IGeometry.IsEmpty
            Get
                Return Points.Count = 0
            End Get
        End Property

        Public ReadOnly Property Envelope As IEnvelope Implements IGeometry.Envelope
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        Public Sub SetEmpty() Implements IGeometry.SetEmpty
            Points.Clear()
        End Sub

        Public ReadOnly Property PointCount As Integer Implements IPointCollection.PointCount
            Get
                Return Points.Count
            End Get
        End Property

        Public ReadOnly Property Point(ByVal index As Integer) As IPoint Implements IPointCollection.Point
            Get
                Return Points(index)
            End Get
        End Property

        Public Sub AddPoint(ByVal inPoint As IPoint, Optional ByRef before As Object = Nothing, Optional ByRef after As Object = Nothing) Implements IPointCollection.AddPoint
            Dim p As New PointClass
            p.PutCoords(inPoint.X, inPoint.Y)
            p.Z = inPoint.Z
            Points.Add(p)
        End Sub

        Public Sub RemovePoints(ByVal index As Integer, ByVal count As Integer) Implements IPointCollection.RemovePoints
            Points.RemoveRange(index, count)
        End Sub

        ''' <summary>The polygon's rings: the stand-in holds one.</summary>
        Public ReadOnly Property GeometryCount As Integer Implements IGeometryCollection.GeometryCount
            Get
                Return If(Points.Count = 0, 0, 1)
            End Get
        End Property

        Public ReadOnly Property Geometry(ByVal index As Integer) As IGeometry Implements IGeometryCollection.Geometry
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        Public Sub AddGeometry(ByVal inGeometry As IGeometry, Optional ByRef before As Object = Nothing, Optional ByRef after As Object = Nothing) Implements IGeometryCollection.AddGeometry
            Throw New NotImplementedException()
        End Sub

        Public Sub RemoveGeometries(ByVal index As Integer, ByVal count As Integer) Implements IGeometryCollection.RemoveGeometries
            If index = 0 AndAlso count >= 1 Then Points.Clear()
        End Sub

        ''' <summary>The ring's area by the shoelace formula: positive for a clockwise ring, negative for a hole.</summary>
        Public ReadOnly Property Area As Double Implements IArea.Area
            Get
                Dim a As Double = 0
                For i As Integer = 0 To Points.Count - 1
                    Dim p As IPoint = Points(i), q As IPoint = Points((i + 1) Mod Points.Count)
                    a += p.X * q.Y - q.X * p.Y
                Next
                Return -a / 2
            End Get
        End Property

        Public ReadOnly Property Centroid As IPoint Implements IArea.Centroid
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        ''' <summary>The perimeter.</summary>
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

        Public Sub Simplify() Implements ITopologicalOperator.Simplify
            Throw New NotImplementedException()
        End Sub

        Public Function Buffer(ByVal distance As Double) As IGeometry Implements ITopologicalOperator.Buffer
            Throw New NotImplementedException()
        End Function

        Public Function Intersect(ByVal other As IGeometry, ByVal resultDimension As esriGeometryDimension) As IGeometry Implements ITopologicalOperator.Intersect
            Throw New NotImplementedException()
        End Function

        Public Function Union(ByVal other As IGeometry) As IGeometry Implements ITopologicalOperator.Union
            Throw New NotImplementedException()
        End Function

        Public Function Difference(ByVal other As IGeometry) As IGeometry Implements ITopologicalOperator.Difference
            Throw New NotImplementedException()
        End Function

        Public Function Clone() As IClone Implements IClone.Clone
            Dim c As New PolygonClass
            For Each p As IPoint In Points
                c.AddPoint(p)
            Next
            c.SpatialReference = SpatialReference
            Return c
        End Function
    End Class

    Public Class Polygon
        Inherits PolygonClass
    End Class

End Namespace
