' Stand-in for the class identifiers of the host's workspace factories (ESRI.ArcGIS.DataSourcesGDB,
' DataSourcesFile): the file geodatabase factory answers with the class ID the code compares
' against; the others with their ProgIDs.
Imports ESRI.ArcGIS.esriSystem

Namespace ESRI.ArcGIS.DataSourcesGDB

    Partial Public Class FileGDBWorkspaceFactory
        Public Overridable Function GetClassID() As UID Implements ESRI.ArcGIS.Geodatabase.IWorkspaceFactory.GetClassID
            Return New UIDClass() With {.Value = "{71FE75F0-EA0C-4406-873E-B7D53748AE7E}"}
        End Function
    End Class

    Partial Public Class AccessWorkspaceFactory
        Public Overrides Function GetClassID() As UID
            Return New UIDClass() With {.Value = "esriDataSourcesGDB.AccessWorkspaceFactory"}
        End Function
    End Class

    Partial Public Class SdeWorkspaceFactory
        Public Overrides Function GetClassID() As UID
            Return New UIDClass() With {.Value = "esriDataSourcesGDB.SdeWorkspaceFactory"}
        End Function
    End Class

End Namespace

Namespace ESRI.ArcGIS.DataSourcesFile

    Partial Public Class ShapefileWorkspaceFactory
        Public Overridable Function GetClassID() As UID Implements ESRI.ArcGIS.Geodatabase.IWorkspaceFactory.GetClassID
            Return New UIDClass() With {.Value = "esriDataSourcesFile.ShapefileWorkspaceFactory"}
        End Function
    End Class

End Namespace
