' Stand-in for the host's licence initialisation (ESRI.ArcGIS.esriSystem.AoInitialize): this host
' holds no extension licence, so no extension is ever checked out.
Namespace ESRI.ArcGIS.esriSystem

    Public Enum esriLicenseExtensionCode
        esriLicenseExtensionCodeNetwork = 1
        esriLicenseExtensionCodeSpatialAnalyst = 10
        esriLicenseExtensionCode3DAnalyst = 9
    End Enum

    Partial Public Interface IAoInitialize
        Function IsExtensionCheckedOut(ByVal extensionCode As esriLicenseExtensionCode) As Boolean
    End Interface

    Partial Public Class AoInitializeClass
        Implements IAoInitialize

        Public Function IsExtensionCheckedOut(ByVal extensionCode As esriLicenseExtensionCode) As Boolean Implements IAoInitialize.IsExtensionCheckedOut
            Return False
        End Function
    End Class

End Namespace
