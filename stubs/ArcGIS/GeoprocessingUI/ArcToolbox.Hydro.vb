' Stand-in for the host's ESRI.ArcGIS.GeoprocessingUI toolbox extension contracts.
Imports ESRI.ArcGIS.Geoprocessing

Namespace ESRI.ArcGIS.GeoprocessingUI

    Partial Public Interface IArcToolbox
        Function GetToolbyNameString(ByVal name As String) As IGPTool
    End Interface

    Partial Public Interface IArcToolboxExtension
        ReadOnly Property ArcToolbox As IArcToolbox
    End Interface

End Namespace
