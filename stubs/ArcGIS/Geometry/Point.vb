' Stand-in for the host's point coclass (ESRI.ArcGIS.Geometry): coordinates as plain state, the
' operators of every geometry (a buffer around it, its intersection with another).
Imports Nts = NetTopologySuite.Geometries

Namespace ESRI.ArcGIS.Geometry

    Partial Public Class Point
        Inherits GeometryBase
        Implements IPoint

        Private m_empty As Boolean = True
        Private m_x, m_y As Double

        Public Property X As Double Implements IPoint.X
            Get
                Return m_x
            End Get
            Set(ByVal value As Double)
                m_x = value
                m_empty = False
            End Set
        End Property

        Public Property Y As Double Implements IPoint.Y
            Get
                Return m_y
            End Get
            Set(ByVal value As Double)
                m_y = value
                m_empty = False
            End Set
        End Property

        ''' <summary>
        ''' Z and M start at 0 here, whereas a new ArcObjects point has NaN for both.
        ''' </summary>
        Public Property Z As Double Implements IPoint.Z
        Public Property M As Double Implements IPoint.M

        Public Overrides ReadOnly Property GeometryType As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryPoint
            End Get
        End Property

        Public Overrides ReadOnly Property IsEmpty As Boolean
            Get
                Return m_empty
            End Get
        End Property

        ''' <summary>
        ''' Only the flag is set here, so X, Y and QueryCoords keep the old values; ArcObjects gives
        ''' NaN coordinates for an empty point.
        ''' </summary>
        Public Overrides Sub SetEmpty()
            m_empty = True
        End Sub

        Public Sub PutCoords(ByVal X As Double, ByVal Y As Double) Implements IPoint.PutCoords
            m_x = X
            m_y = Y
            m_empty = False
        End Sub

        Public Sub QueryCoords(ByRef X As Double, ByRef Y As Double) Implements IPoint.QueryCoords
            X = m_x
            Y = m_y
        End Sub

        Friend Overrides Function Vertices() As IEnumerable(Of IPoint)
            Return If(m_empty, New IPoint() {}, New IPoint() {Me})
        End Function

        Friend Overrides Function ToNtsGeometry() As Nts.Geometry
            If m_empty Then Return NtsGeometry.Factory.CreatePoint()
            Return NtsGeometry.Factory.CreatePoint(NtsGeometry.Coordinate(Me, ZAware))
        End Function

        Protected Overrides Function CopyShape() As GeometryBase
            Dim c As New PointClass()
            c.TakeShape(Me)
            Return c
        End Function

        Protected Overrides Sub TakeShape(ByVal other As GeometryBase)
            Dim p As Point = CType(other, Point)
            m_x = p.m_x : m_y = p.m_y : m_empty = p.m_empty
            Z = p.Z : M = p.M
        End Sub
    End Class

    Partial Public Class PointClass
        Inherits Point
    End Class

End Namespace
