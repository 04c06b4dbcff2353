' Stand-in for the host's IGeoProcessorSettings (ESRI.ArcGIS.Geoprocessing): the geoprocessing
' settings a tool reads from the environment manager it is run with.
Namespace ESRI.ArcGIS.Geoprocessing

    Partial Public Interface IGeoProcessorSettings
        Property OverwriteOutput As Boolean
    End Interface

End Namespace
