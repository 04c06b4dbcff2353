' Stand-in for the host's geodatabase workspace factories (ESRI.ArcGIS.DataSourcesGDB): file and
' personal geodatabases (folders ending .gdb / .mdb), enterprise (SDE) connections, which the
' stand-in host cannot reach, and the scratch workspace (a personal geodatabase in the temporary
' folder, one per process).
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase

Namespace ESRI.ArcGIS.DataSourcesGDB

    Partial Public Interface IScratchWorkspaceFactory
        ReadOnly Property DefaultScratchWorkspace As IWorkspace
    End Interface

    Partial Public Class FileGDBWorkspaceFactory
        Implements IWorkspaceFactory

        Protected Overridable ReadOnly Property Kind As StandInWorkspaceKind
            Get
                Return StandInWorkspaceKind.FileGeodatabase
            End Get
        End Property

        Public Overridable ReadOnly Property WorkspaceType As esriWorkspaceType Implements IWorkspaceFactory.WorkspaceType
            Get
                Return esriWorkspaceType.esriLocalDatabaseWorkspace
            End Get
        End Property

        ''' <summary>The workspace of the geodatabase folder.</summary>
        Public Overridable Function OpenFromFile(ByVal fileName As String, ByVal hWnd As Integer) As IWorkspace Implements IWorkspaceFactory.OpenFromFile
            Return StandInWorkspace.Open(fileName)
        End Function

        ''' <summary>The workspace named by the DATABASE property.</summary>
        Public Overridable Function Open(ByVal connectionProperties As IPropertySet, ByVal hWnd As Integer) As IWorkspace Implements IWorkspaceFactory.Open
            Dim db As Object = If(connectionProperties Is Nothing, Nothing, connectionProperties.GetProperty("DATABASE"))
            If db Is Nothing Then Throw New Runtime.InteropServices.COMException("The connection properties name no DATABASE.", &H80040228)
            Return StandInWorkspace.Open(CStr(db))
        End Function

        ''' <summary>Makes the geodatabase folder in the parent folder; its name.</summary>
        Public Overridable Function Create(ByVal parentDirectory As String, ByVal name As String, ByVal connectionProperties As IPropertySet, ByVal hWnd As Integer) As IWorkspaceName Implements IWorkspaceFactory.Create
            Dim ws As StandInWorkspace = StandInWorkspace.Create(parentDirectory, name, Kind)
            Return CType(CType(ws, IDataset).FullName, IWorkspaceName)
        End Function
    End Class

    Partial Public Class FileGDBWorkspaceFactoryClass
        Inherits FileGDBWorkspaceFactory
    End Class

    Partial Public Class AccessWorkspaceFactory
        Inherits FileGDBWorkspaceFactory

        Protected Overrides ReadOnly Property Kind As StandInWorkspaceKind
            Get
                Return StandInWorkspaceKind.PersonalGeodatabase
            End Get
        End Property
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

        ''' <summary>
        ''' Opening, connecting and creating all throw here, unlike the public factory, which
        ''' connects to an enterprise geodatabase from a connection file or from connection
        ''' properties.
        ''' </summary>
        Public Overrides Function OpenFromFile(ByVal fileName As String, ByVal hWnd As Integer) As IWorkspace
            Throw Refused()
        End Function

        Public Overrides Function Open(ByVal connectionProperties As IPropertySet, ByVal hWnd As Integer) As IWorkspace
            Throw Refused()
        End Function

        Public Overrides Function Create(ByVal parentDirectory As String, ByVal name As String, ByVal connectionProperties As IPropertySet, ByVal hWnd As Integer) As IWorkspaceName
            Throw Refused()
        End Function

        Private Shared Function Refused() As Exception
            Return New Runtime.InteropServices.COMException("No enterprise geodatabase server is reachable from this host.", &H80041010)
        End Function
    End Class

    ''' <summary>The scratch workspace: a personal geodatabase in the temporary folder.</summary>
    Partial Public Class ScratchWorkspaceFactory
        Implements IScratchWorkspaceFactory

        Public ReadOnly Property DefaultScratchWorkspace As IWorkspace Implements IScratchWorkspaceFactory.DefaultScratchWorkspace
            Get
                Dim name As String = "scratch" & Diagnostics.Process.GetCurrentProcess().Id.ToString(Globalization.CultureInfo.InvariantCulture) & ".mdb"
                Return StandInWorkspace.Create(IO.Path.GetTempPath(), name, StandInWorkspaceKind.PersonalGeodatabase)
            End Get
        End Property
    End Class

End Namespace
