' Stand-in for the host's raster coclasses (ESRI.ArcGIS.DataSourcesRaster): a raster dataset over
' one ASCII grid file (see StandIn.RasterFiles), the raster made from it with its properties, its
' cursor and pixel blocks, and the raster workspace factory.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Namespace ESRI.ArcGIS.DataSourcesRaster

    ''' <summary>A raster dataset: the cells of one grid file (row 0 at the top), its origin at the
    ''' lower left, square cells, one band.</summary>
    Public Class RasterDataset
        Implements IRasterDataset, IDataset, IGeoDataset

        Private ReadOnly m_file As String
        Friend ReadOnly Values As Double(,)
        Friend ReadOnly XMin, YMin, CellSize, NoData As Double
        Friend ReadOnly PixelType As rstPixelType
        Friend ReadOnly SpatialRef As ISpatialReference

        Public Sub New(ByVal file As String, ByVal values As Double(,), ByVal xMin As Double, ByVal yMin As Double,
                       ByVal cellSize As Double, ByVal noData As Double, ByVal pixelType As rstPixelType, ByVal sr As ISpatialReference)
            m_file = file
            Me.Values = values
            Me.XMin = xMin
            Me.YMin = yMin
            Me.CellSize = cellSize
            Me.NoData = noData
            Me.PixelType = pixelType
            SpatialRef = sr
        End Sub

        Friend ReadOnly Property Rows As Integer
            Get
                Return Values.GetLength(0)
            End Get
        End Property

        Friend ReadOnly Property Columns As Integer
            Get
                Return Values.GetLength(1)
            End Get
        End Property

        ''' <summary>The cell's value in the raster's pixel type, or Nothing where it is NoData.</summary>
        Friend Function Cell(ByVal row As Integer, ByVal col As Integer) As Object
            Dim v As Double = Values(row, col)
            If v = NoData Then Return Nothing
            If PixelType = rstPixelType.PT_FLOAT Then Return CSng(v)
            Return CInt(v)
        End Function

        Public Function CreateDefaultRaster() As IRaster Implements IRasterDataset.CreateDefaultRaster
            Return New Raster(Me)
        End Function

        Public ReadOnly Property Name As String Implements IDataset.Name
            Get
                Return IO.Path.GetFileNameWithoutExtension(m_file)
            End Get
        End Property

        Public ReadOnly Property Type As esriDatasetType Implements IDataset.Type
            Get
                Return esriDatasetType.esriDTRasterDataset
            End Get
        End Property

        Public ReadOnly Property Workspace As IWorkspace Implements IDataset.Workspace
            Get
                Return StandIn.RasterFiles.WorkspaceOf(m_file)
            End Get
        End Property

        ''' <summary>A raster dataset holds no other datasets.</summary>
        Public ReadOnly Property Subsets As IEnumDataset Implements IDataset.Subsets
            Get
                Return Nothing
            End Get
        End Property

        Public ReadOnly Property FullName As IName Implements IDataset.FullName
            Get
                Return Nothing
            End Get
        End Property

        Public Sub Delete() Implements IDataset.Delete
            StandIn.RasterFiles.Delete(m_file)
        End Sub

        Public ReadOnly Property Extent As IEnvelope Implements IGeoDataset.Extent
            Get
                Dim e As New EnvelopeClass()
                e.PutCoords(XMin, YMin, XMin + Columns * CellSize, YMin + Rows * CellSize)
                e.SpatialReference = SpatialRef
                Return e
            End Get
        End Property

        Public ReadOnly Property SpatialReference As ISpatialReference Implements IGeoDataset.SpatialReference
            Get
                Return SpatialRef
            End Get
        End Property
    End Class

    ''' <summary>A raster over a dataset's cells: its properties, a cursor over its pixel blocks,
    ''' cells by pixel and by map coordinates.</summary>
    Public Class Raster
        Implements IRaster, IRaster2, IRasterProps, IGeoDataset

        Private ReadOnly m_ds As RasterDataset

        Public Sub New(ByVal dataset As RasterDataset)
            m_ds = dataset
        End Sub

        Public Function CreateCursor() As IRasterCursor Implements IRaster.CreateCursor
            Return New RasterCursor(m_ds)
        End Function

        Public ReadOnly Property RasterDataset As IRasterDataset Implements IRaster2.RasterDataset
            Get
                Return m_ds
            End Get
        End Property

        ''' <summary>The cell value of band 0 (Nothing where NoData).</summary>
        Public Function GetPixelValue(ByVal band As Integer, ByVal column As Integer, ByVal row As Integer) As Object Implements IRaster2.GetPixelValue
            If band <> 0 Then Throw New ArgumentOutOfRangeException(NameOf(band), "The raster has one band.")
            Return m_ds.Cell(row, column)
        End Function

        ''' <summary>The column and row of the cell holding a map point (outside the raster they
        ''' fall outside 0..Width-1 / 0..Height-1).</summary>
        Public Sub MapToPixel(ByVal x As Double, ByVal y As Double, <Runtime.InteropServices.Out> ByRef column As Integer, <Runtime.InteropServices.Out> ByRef row As Integer) Implements IRaster2.MapToPixel
            column = CInt(Math.Floor((x - m_ds.XMin) / m_ds.CellSize))
            row = CInt(Math.Floor((m_ds.YMin + m_ds.Rows * m_ds.CellSize - y) / m_ds.CellSize))
        End Sub

        Public ReadOnly Property Extent As IEnvelope Implements IRasterProps.Extent, IGeoDataset.Extent
            Get
                Return m_ds.Extent
            End Get
        End Property

        Public ReadOnly Property SpatialReference As ISpatialReference Implements IRasterProps.SpatialReference, IGeoDataset.SpatialReference
            Get
                Return m_ds.SpatialRef
            End Get
        End Property

        Public ReadOnly Property Height As Integer Implements IRasterProps.Height
            Get
                Return m_ds.Rows
            End Get
        End Property

        Public ReadOnly Property Width As Integer Implements IRasterProps.Width
            Get
                Return m_ds.Columns
            End Get
        End Property

        ''' <summary>The NoData value of each band (one), in the pixel type.</summary>
        Public ReadOnly Property NoDataValue As Object Implements IRasterProps.NoDataValue
            Get
                If m_ds.PixelType = rstPixelType.PT_FLOAT Then Return New Single() {CSng(m_ds.NoData)}
                Return New Integer() {CInt(m_ds.NoData)}
            End Get
        End Property

        Public Function MeanCellSize() As IPnt Implements IRasterProps.MeanCellSize
            Return New PntClass() With {.X = m_ds.CellSize, .Y = m_ds.CellSize}
        End Function

        Public ReadOnly Property PixelType As rstPixelType Implements IRasterProps.PixelType
            Get
                Return m_ds.PixelType
            End Get
        End Property
    End Class

    ''' <summary>Walks a raster in blocks of full rows (at most 128), from the top; it stands on
    ''' the first block when made.</summary>
    Public Class RasterCursor
        Implements IRasterCursor

        Private Const BlockRows As Integer = 128
        Private ReadOnly m_ds As RasterDataset
        Private m_top As Integer

        Public Sub New(ByVal dataset As RasterDataset)
            m_ds = dataset
        End Sub

        Public ReadOnly Property PixelBlock As IPixelBlock Implements IRasterCursor.PixelBlock
            Get
                Return New PixelBlock(m_ds, m_top, Math.Min(BlockRows, m_ds.Rows - m_top))
            End Get
        End Property

        ''' <summary>The block's top left cell: X the column, Y the row.</summary>
        Public ReadOnly Property TopLeft As IPnt Implements IRasterCursor.TopLeft
            Get
                Return New PntClass() With {.X = 0, .Y = m_top}
            End Get
        End Property

        ''' <summary>Moves to the next block; False (staying on the last one) when there is none.</summary>
        Public Function [Next]() As Boolean Implements IRasterCursor.Next
            If m_top + BlockRows >= m_ds.Rows Then Return False
            m_top += BlockRows
            Return True
        End Function

        Public Sub Reset() Implements IRasterCursor.Reset
            m_top = 0
        End Sub
    End Class

    ''' <summary>A block of a raster's cells: full rows from a top row.</summary>
    Public Class PixelBlock
        Implements IPixelBlock

        Private ReadOnly m_ds As RasterDataset
        Private ReadOnly m_top, m_rows As Integer

        Public Sub New(ByVal dataset As RasterDataset, ByVal top As Integer, ByVal rows As Integer)
            m_ds = dataset
            m_top = top
            m_rows = rows
        End Sub

        Public ReadOnly Property Width As Integer Implements IPixelBlock.Width
            Get
                Return m_ds.Columns
            End Get
        End Property

        Public ReadOnly Property Height As Integer Implements IPixelBlock.Height
            Get
                Return m_rows
            End Get
        End Property

        ''' <summary>The value at column x, row y of the block (Nothing where NoData).</summary>
        Public Function GetVal(ByVal plane As Integer, ByVal x As Integer, ByVal y As Integer) As Object Implements IPixelBlock.GetVal
            If plane <> 0 Then Throw New ArgumentOutOfRangeException(NameOf(plane), "The raster has one band.")
            If y < 0 OrElse y >= m_rows Then Throw New ArgumentOutOfRangeException(NameOf(y))
            Return m_ds.Cell(m_top + y, x)
        End Function
    End Class

    ''' <summary>Opens a folder of rasters: the same workspace object as any other opener of that
    ''' folder.</summary>
    Partial Public Class RasterWorkspaceFactory
        Inherits DataSourcesFile.ShapefileWorkspaceFactory

        Public Overrides Function GetClassID() As UID
            Return New UIDClass() With {.Value = "esriDataSourcesRaster.RasterWorkspaceFactory"}
        End Function
    End Class

    Partial Public Class RasterWorkspaceFactoryClass
        Inherits RasterWorkspaceFactory
    End Class

End Namespace
