' Stand-in for the host's raster data sources (ESRI.ArcGIS.DataSourcesRaster): raster
' workspaces, raster properties and rasters by cell.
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
        ReadOnly Property Extent As IEnvelope
        ReadOnly Property Height As Integer
        ReadOnly Property Width As Integer
        ReadOnly Property NoDataValue As Object
        Function MeanCellSize() As IPnt
        ReadOnly Property SpatialReference As ISpatialReference
    End Interface

    ''' <summary>A raster's cells by column and row, and the conversions between cells and map
    ''' coordinates.</summary>
    Partial Public Interface IRaster2
        Inherits IRaster
        ReadOnly Property RasterDataset As IRasterDataset
        Function GetPixelValue(ByVal iBand As Integer, ByVal iColumn As Integer, ByVal iRow As Integer) As Object
        Sub MapToPixel(ByVal x As Double, ByVal y As Double, <Runtime.InteropServices.Out> ByRef pColumn As Integer, <Runtime.InteropServices.Out> ByRef pRow As Integer)
    End Interface

End Namespace
