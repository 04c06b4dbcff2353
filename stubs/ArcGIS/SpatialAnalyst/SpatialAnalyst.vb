' Stand-in for the host's Spatial Analyst operators (ESRI.ArcGIS.SpatialAnalyst). The stand-in
' host holds no Spatial Analyst licence, so the operators fail as they would unlicensed.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Namespace ESRI.ArcGIS.SpatialAnalyst

    Partial Public Interface IConditionalOp
        Function Con(ByVal conditionalRaster As IGeoDataset, ByVal trueRaster As IGeoDataset, Optional ByVal falseRaster As IGeoDataset = Nothing) As IGeoDataset
    End Interface

    Partial Public Interface IExtractionOp
        Function Polygon(ByVal geoDataset As IGeoDataset, ByVal inPolygon As IPolygon, Optional ByVal selectInside As Boolean = True) As IGeoDataset
    End Interface

    Partial Public Interface ILogicalOp
        Function IsNull(ByVal geoDataset As IGeoDataset) As IGeoDataset
    End Interface

    ''' <summary>Spatial Analyst operators: without the extension's licence each operation fails.</summary>
    Partial Public Class RasterOpBase
        Protected Shared Function Unlicensed() As Exception
            Return New System.Runtime.InteropServices.COMException("Spatial Analyst extension is not licensed.")
        End Function
    End Class

    Partial Public Class RasterConditionalOp
        Inherits RasterOpBase
        Implements IConditionalOp

        ''' <summary>
        ''' Throws whatever rasters are passed; with the licence, Con returns a new raster that
        ''' takes trueRaster's cells where the condition holds.
        ''' </summary>
        Public Function Con(ByVal conditionalRaster As IGeoDataset, ByVal trueRaster As IGeoDataset, Optional ByVal falseRaster As IGeoDataset = Nothing) As IGeoDataset Implements IConditionalOp.Con
            Throw Unlicensed()
        End Function
    End Class

    Partial Public Class RasterExtractionOp
        Inherits RasterOpBase
        Implements IExtractionOp

        ''' <summary>
        ''' Throws; with the licence, Polygon returns the cells inside (or outside) the polygon as a
        ''' new raster.
        ''' </summary>
        Public Function Polygon(ByVal geoDataset As IGeoDataset, ByVal polygon1 As IPolygon, Optional ByVal selectInside As Boolean = True) As IGeoDataset Implements IExtractionOp.Polygon
            Throw Unlicensed()
        End Function
    End Class

    Partial Public Class RasterExtractionOpClass
        Inherits RasterExtractionOp
    End Class

    Partial Public Class RasterMathOps
        Inherits RasterOpBase
        Implements ILogicalOp

        Public Function IsNull(ByVal geoDataset As IGeoDataset) As IGeoDataset Implements ILogicalOp.IsNull
            Throw Unlicensed()
        End Function
    End Class

End Namespace
