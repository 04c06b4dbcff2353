' Stand-in for the host's envelope coclass (ESRI.ArcGIS.Geometry): a rectangle's corners (and its
' Z range where set) as plain state; as a geometry in the operators it is that rectangle.
Imports Nts = NetTopologySuite.Geometries

Namespace ESRI.ArcGIS.Geometry

    ''' <summary>An envelope holds its corners; Expand grows it about its centre.</summary>
    Partial Public Class EnvelopeClass
        Inherits GeometryBase
        Implements IEnvelope

        Public Property XMin As Double Implements IEnvelope.XMin
        Public Property YMin As Double Implements IEnvelope.YMin
        Public Property XMax As Double Implements IEnvelope.XMax
        Public Property YMax As Double Implements IEnvelope.YMax
        Public Property ZMin As Double
        Public Property ZMax As Double

        Public ReadOnly Property Width As Double Implements IEnvelope.Width
            Get
                Return XMax - XMin
            End Get
        End Property

        Public ReadOnly Property Height As Double Implements IEnvelope.Height
            Get
                Return YMax - YMin
            End Get
        End Property

        Public Overrides ReadOnly Property GeometryType As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryEnvelope
            End Get
        End Property

        ''' <summary>
        ''' A new envelope holds zeros and counts as not empty here, whereas the host's new envelope
        ''' is empty; only SetEmpty or inverted corners make this one empty.
        ''' </summary>
        Public Overrides ReadOnly Property IsEmpty As Boolean
            Get
                Return XMax < XMin OrElse YMax < YMin
            End Get
        End Property

        Public Overrides ReadOnly Property Envelope As IEnvelope
            Get
                Return CType(Clone(), IEnvelope)
            End Get
        End Property

        ''' <summary>
        ''' Empties by inverting the corners, so XMin, Width and the rest read 0 or -1 afterwards,
        ''' where the host's empty envelope reports NaN.
        ''' </summary>
        Public Overrides Sub SetEmpty()
            PutCoords(0, 0, -1, -1)
        End Sub

        Public Sub PutCoords(ByVal XMin As Double, ByVal YMin As Double, ByVal XMax As Double, ByVal YMax As Double) Implements IEnvelope.PutCoords
            Me.XMin = XMin : Me.YMin = YMin : Me.XMax = XMax : Me.YMax = YMax
        End Sub

        Public Sub QueryCoords(ByRef XMin As Double, ByRef YMin As Double, ByRef XMax As Double, ByRef YMax As Double) Implements IEnvelope.QueryCoords
            XMin = Me.XMin : YMin = Me.YMin : XMax = Me.XMax : YMax = Me.YMax
        End Sub

        Public Sub Expand(ByVal dx As Double, ByVal dy As Double, ByVal asRatio As Boolean) Implements IEnvelope.Expand
            Dim hw As Double = If(asRatio, Width * dx, Width + 2 * dx) / 2
            Dim hh As Double = If(asRatio, Height * dy, Height + 2 * dy) / 2
            Dim cx As Double = (XMin + XMax) / 2, cy As Double = (YMin + YMax) / 2
            PutCoords(cx - hw, cy - hh, cx + hw, cy + hh)
        End Sub

        Friend Overrides Function Vertices() As IEnumerable(Of IPoint)
            If IsEmpty Then Return New IPoint() {}
            Return {Corner(XMin, YMin), Corner(XMax, YMax)}
        End Function

        Private Function Corner(ByVal x As Double, ByVal y As Double) As IPoint
            Dim p As New PointClass()
            p.PutCoords(x, y)
            Return p
        End Function

        Friend Overrides Function ToNtsGeometry() As Nts.Geometry
            If IsEmpty Then Return NtsGeometry.Factory.CreatePolygon()
            Return NtsGeometry.Factory.ToGeometry(New Nts.Envelope(XMin, XMax, YMin, YMax))
        End Function

        Protected Overrides Function CopyShape() As GeometryBase
            Dim c As New EnvelopeClass()
            c.TakeShape(Me)
            Return c
        End Function

        Protected Overrides Sub TakeShape(ByVal other As GeometryBase)
            Dim e As EnvelopeClass = TryCast(other, EnvelopeClass)
            If e Is Nothing Then
                Dim env As IEnvelope = other.Envelope
                PutCoords(env.XMin, env.YMin, env.XMax, env.YMax)
            Else
                PutCoords(e.XMin, e.YMin, e.XMax, e.YMax)
                ZMin = e.ZMin : ZMax = e.ZMax
            End If
        End Sub
    End Class

End Namespace
