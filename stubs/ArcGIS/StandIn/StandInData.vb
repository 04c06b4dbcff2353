' Stand-in plumbing, not part of the host's libraries: what the stand-in's libraries and the
' stand-in host program share at run time (datasets opened by path, the tables written back when
' the host ends, the editor's hooks on stored objects, the host's application and focus map).
Imports ESRI.ArcGIS.Geodatabase

Namespace ESRI.ArcGIS.StandIn

    Public Module StandInData

        ''' <summary>The table, feature class or raster dataset at a path: a workspace folder
        ''' (a name ending .gdb / .mdb, or any folder), an optional feature dataset subfolder and
        ''' the dataset's name, with or without its file extension; `\` or `/` alike.</summary>
        Public Function OpenDataset(ByVal path As String) As IDataset
            Throw New NotImplementedException()
        End Function

        ''' <summary>Writes every table changed since it was loaded back to its file.</summary>
        Public Sub SaveAll()
            Throw New NotImplementedException()
        End Sub

        ''' <summary>Set by the host's editor: called with each object stored new, changed or
        ''' deleted, whatever the workspace; the editor fires its events where it is editing.</summary>
        Public ObjectCreated As Action(Of IObject)
        Public ObjectChanged As Action(Of IObject)
        Public ObjectDeleted As Action(Of IObject)

        ''' <summary>Set by the host program: its application (IApplication) and the document's
        ''' focus map (IMap), for the libraries that reach them without a hook.</summary>
        Public Property Application As Object
        Public Property FocusMap As Object

    End Module

End Namespace
