' Stand-in for the host's catalog library (ESRI.ArcGIS.Catalog): layer files.
Imports ESRI.ArcGIS.Carto

Namespace ESRI.ArcGIS.Catalog

    Partial Public Interface IGxLayer
        Property Layer As ILayer
    End Interface

End Namespace
