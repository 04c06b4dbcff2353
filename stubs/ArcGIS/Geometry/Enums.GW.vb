' Stand-in for the host's geometry enumerations (ESRI.ArcGIS.Geometry) that the groundwater part uses.
Namespace ESRI.ArcGIS.Geometry

    Public Enum esriGeometryType
        esriGeometryNull = 0
        esriGeometryPoint = 1
        esriGeometryMultipoint = 2
        esriGeometryPolyline = 3
        esriGeometryPolygon = 4
        esriGeometryEnvelope = 5
        esriGeometryPath = 6
        esriGeometryAny = 7
        esriGeometryMultiPatch = 9
        esriGeometryRing = 11
        esriGeometryLine = 13
        esriGeometryCircularArc = 14
        esriGeometryBezier3Curve = 15
        esriGeometryEllipticArc = 16
        esriGeometryBag = 17
        esriGeometryTriangleStrip = 18
        esriGeometryTriangleFan = 19
        esriGeometryRay = 20
        esriGeometrySphere = 21
        esriGeometryTriangles = 22
    End Enum

    Public Enum esriPatchType
        esriPatchTypeTriangleStrip = 0
        esriPatchTypeTriangleFan = 1
        esriPatchTypeTriangles = 2
        esriPatchTypeRing = 3
        esriPatchTypeOuterRing = 4
        esriPatchTypeInnerRing = 5
        esriPatchTypeFirstRing = 6
    End Enum

End Namespace
