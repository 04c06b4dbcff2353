' Stand-in for the host's geometry enumerations (ESRI.ArcGIS.Geometry) that the groundwater part uses.
Namespace ESRI.ArcGIS.Geometry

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
