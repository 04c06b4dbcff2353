' Stand-in for the host's geodatabase workspace factories (ESRI.ArcGIS.DataSourcesGDB): file and
' personal geodatabases, enterprise (SDE) connections and the scratch workspace.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase

Namespace ESRI.ArcGIS.DataSourcesGDB

    Partial Public Interface IScratchWorkspaceFactory
        ReadOnly Property DefaultScratchWorkspace As IWorkspace
    End Interface

    Partial Public Class FileGDBWorkspaceFactory
        Implements IWorkspaceFactory

        Public Overridable ReadOnly Property WorkspaceType As esriWorkspaceType Implements IWorkspaceFactory.WorkspaceType
            Get
                Return esriWorkspaceType.esriLocalDatabaseWorkspace
            End Get
        End Property

        Public Function OpenFromFile(ByVal fileName As String, ByVal hWnd As Integer) As IWorkspace Implements IWorkspaceFactory.OpenFromFile
            Throw New NotImplementedException()
        End Function

        Public Function Open(ByVal connectionProperties As IPropertySet, ByVal hWnd As Integer) As IWorkspace Implements IWorkspaceFactory.Open
            Throw New NotImplementedException()
        End Function

        Public Function Create(ByVal parentDirectory As String, ByVal name As String, ByVal connectionProperties As IPropertySet, ByVal hWnd As Integer) As IWorkspaceName Implements IWorkspaceFactory.Create
            Throw New NotImplementedException()
        End Function
    End Class

    Partial Public Class FileGDBWorkspaceFactoryClass
        Inherits FileGDBWorkspaceFactory
    End Class

    Partial Public Class AccessWorkspaceFactory
        Inherits FileGDBWorkspaceFactory
    End Class

    Partial Public Class AccessWorkspaceFactoryClass
        Inherits AccessWorkspaceFactory
    End Class

    ''' <summary>Enterprise geodatabase connections: the stand-in host reaches no database server.</summary>
    Partial Public Class SdeWorkspaceFactory
        Inherits FileGDBWorkspaceFactory

        Public Overrides ReadOnly Property WorkspaceType As esriWorkspaceType
            Get
                Return esriWorkspaceType.esriRemoteDatabaseWorkspace
            End Get
        End Property
    End Class

    Partial Public Class ScratchWorkspaceFactory
        Implements IScratchWorkspaceFactory

        Public ReadOnly Property DefaultScratchWorkspace As IWorkspace Implements IScratchWorkspaceFactory.DefaultScratchWorkspace
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class

End Namespace
