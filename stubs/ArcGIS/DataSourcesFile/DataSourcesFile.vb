' Stand-in for the host's file workspace factories (ESRI.ArcGIS.DataSourcesFile): shapefile
' folders and coverages, any folder holding .tab files.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase

Namespace ESRI.ArcGIS.DataSourcesFile

    Partial Public Class ShapefileWorkspaceFactory
        Implements IWorkspaceFactory

        Public Overridable ReadOnly Property WorkspaceType As esriWorkspaceType Implements IWorkspaceFactory.WorkspaceType
            Get
                Return esriWorkspaceType.esriFileSystemWorkspace
            End Get
        End Property

        ''' <summary>The workspace of the folder.</summary>
        Public Function OpenFromFile(ByVal fileName As String, ByVal hWnd As Integer) As IWorkspace Implements IWorkspaceFactory.OpenFromFile
            Return StandInWorkspace.Open(fileName)
        End Function

        ''' <summary>The workspace of the folder named by the DATABASE property.</summary>
        Public Function Open(ByVal connectionProperties As IPropertySet, ByVal hWnd As Integer) As IWorkspace Implements IWorkspaceFactory.Open
            Dim db As Object = If(connectionProperties Is Nothing, Nothing, connectionProperties.GetProperty("DATABASE"))
            If db Is Nothing Then Throw New Runtime.InteropServices.COMException("The connection properties name no DATABASE.", &H80040228)
            Return StandInWorkspace.Open(CStr(db))
        End Function

        ''' <summary>Makes the folder in the parent folder; its name.</summary>
        Public Function Create(ByVal parentDirectory As String, ByVal name As String, ByVal connectionProperties As IPropertySet, ByVal hWnd As Integer) As IWorkspaceName Implements IWorkspaceFactory.Create
            Dim ws As StandInWorkspace = StandInWorkspace.Create(parentDirectory, name, StandInWorkspaceKind.Folder)
            Return CType(CType(ws, IDataset).FullName, IWorkspaceName)
        End Function
    End Class

    Partial Public Class ShapefileWorkspaceFactoryClass
        Inherits ShapefileWorkspaceFactory
    End Class

    Partial Public Class ArcInfoWorkspaceFactory
        Inherits ShapefileWorkspaceFactory
    End Class

End Namespace
