' Stand-in for the data side of the host's raster layer (ESRI.ArcGIS.Carto): identify at a point
' (the cell's value as the map tip) and the layer's extent and spatial reference.
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Namespace ESRI.ArcGIS.Carto

    Partial Public Class RasterLayer
        Implements IIdentify, IGeoDataset

        ''' <summary>The cell under a point (the centre of another shape): one identify object
        ''' whose map tip is the cell's value, or "NoData"; Nothing outside the raster.</summary>
        Public Function Identify(ByVal geom As IGeometry) As IArray Implements IIdentify.Identify
            Dim pt As IPoint = TryCast(geom, IPoint)
            Dim x, y As Double
            If pt IsNot Nothing Then
                pt.QueryCoords(x, y)
            Else
                Dim e As IEnvelope = geom.Envelope
                x = (e.XMin + e.XMax) / 2
                y = (e.YMin + e.YMax) / 2
            End If
            Dim r As IRaster2 = CType(Raster, IRaster2)
            Dim props As IRasterProps = CType(Raster, IRasterProps)
            Dim col, row As Integer
            r.MapToPixel(x, y, col, row)
            If col < 0 OrElse row < 0 OrElse col >= props.Width OrElse row >= props.Height Then Return Nothing
            Dim v As Object = r.GetPixelValue(0, col, row)
            Dim found As New ArrayClass()
            found.Add(New RasterIdentifyObj(If(v Is Nothing, "NoData", v.ToString())))
            Return found
        End Function

        Public ReadOnly Property Extent As IEnvelope Implements IGeoDataset.Extent
            Get
                Return CType(Raster, IGeoDataset).Extent
            End Get
        End Property

        Public ReadOnly Property SpatialReference As ISpatialReference Implements IGeoDataset.SpatialReference
            Get
                Return CType(Raster, IGeoDataset).SpatialReference
            End Get
        End Property
    End Class

    ''' <summary>What identify finds on a raster layer: the cell's value as text.</summary>
    Public Class RasterIdentifyObj
        Implements IRasterIdentifyObj

        Public Sub New(ByVal mapTip As String)
            Me.MapTip = mapTip
        End Sub

        Public ReadOnly Property MapTip As String Implements IRasterIdentifyObj.MapTip
    End Class

End Namespace
