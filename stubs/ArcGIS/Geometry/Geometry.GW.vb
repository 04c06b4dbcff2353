' Stand-in for the host's geometry contracts (ESRI.ArcGIS.Geometry) as the groundwater part calls
' them (the coclasses it creates live beside the other geometries).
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

End Namespace
