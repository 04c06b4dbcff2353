' Stand-in for the host's standalone table of a map as the groundwater forms use it: the table
' of the map's table of contents is also the table itself and its dataset (the borehole editor
' lists it by its dataset name, the time-series grapher and the text import search and insert
' through it). Each member hands on to the table the standalone table holds.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase

Namespace ESRI.ArcGIS.Carto

    Partial Public Class StandaloneTable
        Implements ITable, IDataset

        Private ReadOnly Property Data As IDataset
            Get
                Return CType(Table, IDataset)
            End Get
        End Property

        Private ReadOnly Property Fields As IFields Implements IClass.Fields
            Get
                Return Table.Fields
            End Get
        End Property
        Private ReadOnly Property CLSID As UID Implements IClass.CLSID
            Get
                Return Table.CLSID
            End Get
        End Property
        Private ReadOnly Property EXTCLSID As UID Implements IClass.EXTCLSID
            Get
                Return Table.EXTCLSID
            End Get
        End Property
        Private ReadOnly Property OIDFieldName As String Implements IClass.OIDFieldName
            Get
                Return Table.OIDFieldName
            End Get
        End Property
        Private ReadOnly Property HasOID As Boolean Implements IClass.HasOID
            Get
                Return Table.HasOID
            End Get
        End Property
        Private Function FindField(ByVal name As String) As Integer Implements IClass.FindField
            Return Table.FindField(name)
        End Function
        Private Sub AddField(ByVal field As IField) Implements IClass.AddField
            Table.AddField(field)
        End Sub
        Private Sub DeleteField(ByVal field As IField) Implements IClass.DeleteField
            Table.DeleteField(field)
        End Sub
        Private Function CreateRow() As IRow Implements ITable.CreateRow
            Return Table.CreateRow()
        End Function
        Private Function Search(ByVal filter As IQueryFilter, ByVal Recycling As Boolean) As ICursor Implements ITable.Search
            Return Table.Search(filter, Recycling)
        End Function
        Private Function Update(ByVal filter As IQueryFilter, ByVal Recycling As Boolean) As ICursor Implements ITable.Update
            Return Table.Update(filter, Recycling)
        End Function
        Private Function Insert(ByVal useBuffering As Boolean) As ICursor Implements ITable.Insert
            Return Table.Insert(useBuffering)
        End Function
        Private Function CreateRowBuffer() As IRowBuffer Implements ITable.CreateRowBuffer
            Return Table.CreateRowBuffer()
        End Function
        Private Function RowCount(ByVal filter As IQueryFilter) As Integer Implements ITable.RowCount
            Return Table.RowCount(filter)
        End Function
        Private Sub DeleteSearchedRows(ByVal filter As IQueryFilter) Implements ITable.DeleteSearchedRows
            Table.DeleteSearchedRows(filter)
        End Sub
        Private Function SelectRows(ByVal filter As IQueryFilter, ByVal selType As esriSelectionType, ByVal selOption As esriSelectionOption, ByVal selectionContainer As IWorkspace) As ISelectionSet Implements ITable.Select
            Return Table.Select(filter, selType, selOption, selectionContainer)
        End Function

        Private ReadOnly Property DatasetName As String Implements IDataset.Name
            Get
                Return Data.Name
            End Get
        End Property
        Private ReadOnly Property Type As esriDatasetType Implements IDataset.Type
            Get
                Return Data.Type
            End Get
        End Property
        Private ReadOnly Property Workspace As IWorkspace Implements IDataset.Workspace
            Get
                Return Data.Workspace
            End Get
        End Property
        Private ReadOnly Property Subsets As IEnumDataset Implements IDataset.Subsets
            Get
                Return Data.Subsets
            End Get
        End Property
        Private ReadOnly Property FullName As IName Implements IDataset.FullName
            Get
                Return Data.FullName
            End Get
        End Property
        Private Sub Delete() Implements IDataset.Delete
            Data.Delete()
        End Sub
    End Class

End Namespace
