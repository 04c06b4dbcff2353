' Stand-in for the host's standalone table of a map as the groundwater borehole editor uses it:
' the table of the table of contents is also its dataset (the editor lists it by its dataset name).
' Each member hands on to the table the standalone table holds.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase

Namespace ESRI.ArcGIS.Carto

    Partial Public Class StandaloneTable
        Implements IDataset

        Private ReadOnly Property Data As IDataset
            Get
                Return CType(Table, IDataset)
            End Get
        End Property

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
