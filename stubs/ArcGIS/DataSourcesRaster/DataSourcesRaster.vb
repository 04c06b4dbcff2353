' Stand-in for the host's raster data sources (ESRI.ArcGIS.DataSourcesRaster): raster
' workspaces and raster properties.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Namespace ESRI.ArcGIS.DataSourcesRaster

    Partial Public Interface IRasterWorkspace
        Function OpenRasterDataset(ByVal name As String) As IRasterDataset
    End Interface

    Partial Public Interface IRasterWorkspace2
        Inherits IRasterWorkspace
    End Interface

    Partial Public Interface IRasterProps
        Property Extent As IEnvelope
        Property Height As Integer
        Property Width As Integer
        Property NoDataValue As Object
        ReadOnly Property MeanCellSize As IPnt
        Property SpatialReference As ISpatialReference
    End Interface

End Namespace
