' Stand-in for the host's ESRI.ArcGIS.esriSystem extension contracts.
Namespace ESRI.ArcGIS.esriSystem

    Public Enum esriExtensionState
        esriESEnabled = 1
        esriESDisabled = 2
        esriESUnavailable = 4
    End Enum

    Partial Public Interface IExtension
        ReadOnly Property Name As String
        Sub Startup(ByRef initializationData As Object)
        Sub Shutdown()
    End Interface

    Partial Public Interface IExtensionConfig
        ReadOnly Property Description As String
        ReadOnly Property ProductName As String
        Property State As esriExtensionState
    End Interface

    Partial Public Interface IExtensionAccelerators
        Sub CreateAccelerators()
    End Interface

End Namespace
