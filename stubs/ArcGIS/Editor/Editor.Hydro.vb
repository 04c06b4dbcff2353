' Stand-in for the host's ESRI.ArcGIS.Editor snap environment.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Namespace ESRI.ArcGIS.Editor

    Partial Public Interface ISnapEnvironment
        Function SnapPoint(ByVal point As IPoint) As Boolean
    End Interface

End Namespace
