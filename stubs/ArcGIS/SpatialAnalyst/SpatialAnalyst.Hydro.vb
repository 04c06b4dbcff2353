' Stand-in for the host's ESRI.ArcGIS.SpatialAnalyst operators. The stand-in host holds no
' Spatial Analyst licence: each operation fails as it would unlicensed.
Imports ESRI.ArcGIS.Geodatabase

Namespace ESRI.ArcGIS.SpatialAnalyst

    Partial Public Interface IRasterMakerOp
        Function MakeConstant(ByVal constantValue As Double, ByVal makeInteger As Boolean) As IGeoDataset
    End Interface

    Partial Public Interface IMathOp
        Function Minus(ByVal geoDataset1 As IGeoDataset, ByVal geoDataset2 As IGeoDataset) As IGeoDataset
        Function Plus(ByVal geoDataset1 As IGeoDataset, ByVal geoDataset2 As IGeoDataset) As IGeoDataset
    End Interface

    Partial Public Interface IMapAlgebraOp
        Sub BindRaster(ByVal raster As IGeoDataset, ByVal name As String)
        Function Execute(ByVal expression As String) As IGeoDataset
    End Interface

    Partial Public Class RasterMakerOp
        Inherits RasterOpBase
        Implements IRasterMakerOp

        ''' <summary>
        ''' Throws whatever the arguments; with the licence, MakeConstant returns a raster of that
        ''' constant value.
        ''' </summary>
        Public Function MakeConstant(ByVal constantValue As Double, ByVal makeInteger As Boolean) As IGeoDataset Implements IRasterMakerOp.MakeConstant
            Throw Unlicensed()
        End Function
    End Class

    Partial Public Class RasterMapAlgebraOp
        Inherits RasterOpBase
        Implements IMapAlgebraOp

        Public Sub BindRaster(ByVal raster As IGeoDataset, ByVal name As String) Implements IMapAlgebraOp.BindRaster
            Throw Unlicensed()
        End Sub

        ''' <summary>
        ''' Throws; with the licence, Execute evaluates the expression over rasters bound by
        ''' BindRaster and returns the result.
        ''' </summary>
        Public Function Execute(ByVal expression As String) As IGeoDataset Implements IMapAlgebraOp.Execute
            Throw Unlicensed()
        End Function
    End Class

    Partial Public Class RasterMathOps
        Implements IMathOp

        Public Function Minus(ByVal geoDataset1 As IGeoDataset, ByVal geoDataset2 As IGeoDataset) As IGeoDataset Implements IMathOp.Minus
            Throw Unlicensed()
        End Function

        Public Function Plus(ByVal geoDataset1 As IGeoDataset, ByVal geoDataset2 As IGeoDataset) As IGeoDataset Implements IMathOp.Plus
            Throw Unlicensed()
        End Function
    End Class

End Namespace
