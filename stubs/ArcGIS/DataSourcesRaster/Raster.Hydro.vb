' Stand-in for the host's ESRI.ArcGIS.DataSourcesRaster raster pixel type and statistics.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Namespace ESRI.ArcGIS.DataSourcesRaster

    Partial Public Interface IRasterProps
        ReadOnly Property PixelType As rstPixelType
    End Interface

    Partial Public Interface IRasterStatistics
        ReadOnly Property Minimum As Double
        ReadOnly Property Maximum As Double
    End Interface

End Namespace
