' Stand-in for the host's ESRI.ArcGIS.Geometry members that the drainage parts call beside those
' of the other parts: envelope expansion, sub-curves, label points, containment.
Namespace ESRI.ArcGIS.Geometry

    Partial Public Interface IEnvelope
        Inherits IGeometry
        Sub QueryCoords(ByRef XMin As Double, ByRef YMin As Double, ByRef XMax As Double, ByRef YMax As Double)
        Sub Expand(ByVal dx As Double, ByVal dy As Double, ByVal asRatio As Boolean)
    End Interface

    Partial Public Interface ICurve
        Inherits IGeometry
        Sub GetSubcurve(ByVal fromDistance As Double, ByVal toDistance As Double, ByVal asRatio As Boolean, ByRef outSubcurve As ICurve)
    End Interface

    Partial Public Interface IArea
        ReadOnly Property LabelPoint As IPoint
    End Interface

    Partial Public Interface IRelationalOperator
        Function Contains(ByVal other As IGeometry) As Boolean
    End Interface

End Namespace
