' Stand-in for the host's licence initialisation (ESRI.ArcGIS.esriSystem.AoInitialize): this host
' holds no extension licence, so no extension is ever checked out.
Namespace ESRI.ArcGIS.esriSystem

    Public Enum esriLicenseExtensionCode
        esriLicenseExtensionCodeNetwork = 1
        esriLicenseExtensionCodeSpatialAnalyst = 10
        esriLicenseExtensionCode3DAnalyst = 9
    End Enum

    Public Enum esriLicenseStatus
        esriLicenseAvailable = 10
        esriLicenseNotLicensed = 20
        esriLicenseUnavailable = 30
        esriLicenseFailure = 40
        esriLicenseAlreadyInitialized = 50
        esriLicenseNotInitialized = 60
        esriLicenseCheckedOut = 70
        esriLicenseCheckedIn = 80
    End Enum

    Partial Public Interface IAoInitialize
        Function IsExtensionCheckedOut(ByVal extensionCode As esriLicenseExtensionCode) As Boolean
        Function CheckOutExtension(ByVal extensionCode As esriLicenseExtensionCode) As esriLicenseStatus
    End Interface

    Partial Public Class AoInitializeClass
        Implements IAoInitialize

        Public Function IsExtensionCheckedOut(ByVal extensionCode As esriLicenseExtensionCode) As Boolean Implements IAoInitialize.IsExtensionCheckedOut
            Return False
        End Function

        Public Function CheckOutExtension(ByVal extensionCode As esriLicenseExtensionCode) As esriLicenseStatus Implements IAoInitialize.CheckOutExtension
            Return esriLicenseStatus.esriLicenseNotLicensed
        End Function
    End Class

End Namespace
