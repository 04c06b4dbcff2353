' Stand-in for the host's geometry library (ESRI.ArcGIS.Geometry) as the MODFLOW tools call it
' besides the common members: the contracts of closing a polygon's rings and of the spatial
' reference environment that reads a projection file (the classes are in Polygon.vb and
' SpatialReferences.vb).
Namespace ESRI.ArcGIS.Geometry

    Partial Public Interface IPolygon
        Sub Close()
    End Interface

    Partial Public Interface ISpatialReferenceFactory3
        Function CreateESRISpatialReferenceFromPRJFile(ByVal prjFile As String) As ISpatialReference
    End Interface

End Namespace
