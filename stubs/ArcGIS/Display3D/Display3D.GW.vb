' Stand-in for the host's 3D display library (ESRI.ArcGIS.Display3D); the groundwater part names
' the namespace and calls none of its members.
Namespace ESRI.ArcGIS.Display3D

    Partial Public Interface ISymbol3D
    End Interface

End Namespace
