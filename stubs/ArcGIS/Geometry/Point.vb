' Stand-in for the host's point coclass (ESRI.ArcGIS.Geometry): coordinates as plain state.
Namespace ESRI.ArcGIS.Geometry

    Partial Public Class PointClass
        Implements IPoint, esriSystem.IClone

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

        Public Property Z As Double Implements IPoint.Z
        Public Property M As Double Implements IPoint.M
        Public Property SpatialReference As ISpatialReference Implements IGeometry.SpatialReference

        Public ReadOnly Property GeometryType As esriGeometryType Implements IGeometry.GeometryType
            Get
                Return esriGeometryType.esriGeometryPoint
            End Get
        End Property

        Public ReadOnly Property IsEmpty As Boolean Implements IGeometry.IsEmpty
            Get
                Return m_empty
            End Get
        End Property

        Public ReadOnly Property Envelope As IEnvelope Implements IGeometry.Envelope
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        Public Sub SetEmpty() Implements IGeometry.SetEmpty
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

        Public Function Clone() As esriSystem.IClone Implements esriSystem.IClone.Clone
            Return CType(MemberwiseClone(), esriSystem.IClone)
        End Function
    End Class

    Public Class Point
        Inherits PointClass
    End Class

End Namespace
