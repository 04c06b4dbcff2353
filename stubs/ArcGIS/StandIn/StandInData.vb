' Stand-in plumbing, not part of the host's libraries: what the stand-in's libraries and the
' stand-in host program share at run time (datasets opened by path, the tables written back when
' the host ends, the editor's hooks on stored objects, the host's application and focus map).
Imports ESRI.ArcGIS.Geodatabase

Namespace ESRI.ArcGIS.StandIn

    Public Module StandInData

        ''' <summary>The table, feature class or raster dataset at a path: a workspace folder
        ''' (a name ending .gdb / .mdb, or any folder), an optional feature dataset subfolder and
        ''' the dataset's name, with or without its file extension; `\` or `/` alike. A folder
        ''' gives its workspace (or feature dataset) as a dataset; Nothing when nothing is there.</summary>
        Public Function OpenDataset(ByVal path As String) As IDataset
            Dim p As String = StandInWorkspace.NormalizePath(path)
            If p = "" Then Return Nothing
            If IO.Directory.Exists(p) Then
                Dim parent As String = IO.Path.GetDirectoryName(p)
                If parent IsNot Nothing AndAlso StandInWorkspace.KindOf(parent) <> StandInWorkspaceKind.Folder AndAlso StandInWorkspace.KindOf(p) = StandInWorkspaceKind.Folder Then
                    Return CType(StandInWorkspace.Open(parent).OpenFeatureDataset(IO.Path.GetFileName(p)), IDataset)
                End If
                Return StandInWorkspace.Open(p)
            End If
            Dim ext As String = IO.Path.GetExtension(p).ToLowerInvariant()
            Dim bare As String = If(ext = ".tab" OrElse ext = ".asc" OrElse ext = ".shp" OrElse ext = ".dbf", p.Substring(0, p.Length - ext.Length), p)
            Dim folder As String = IO.Path.GetDirectoryName(bare)
            If folder Is Nothing OrElse Not IO.Directory.Exists(folder) Then Return Nothing
            Dim name As String = IO.Path.GetFileName(bare)
            ' the workspace: the geodatabase above a feature dataset folder, else the folder
            Dim wsPath As String = folder
            Dim up As String = IO.Path.GetDirectoryName(folder)
            If up IsNot Nothing AndAlso StandInWorkspace.KindOf(up) <> StandInWorkspaceKind.Folder AndAlso StandInWorkspace.KindOf(folder) = StandInWorkspaceKind.Folder Then
                wsPath = up
                name = IO.Path.GetFileName(folder) & "/" & name
            End If
            Dim ws As StandInWorkspace = StandInWorkspace.Open(wsPath)
            If ext <> ".asc" Then
                Dim t As StandInTable = ws.FindTable(name)
                If t IsNot Nothing Then Return t
            End If
            If IO.File.Exists(StandInWorkspace.NormalizePath(bare & ".asc")) Then Return TryCast(RasterFiles.Open(bare & ".asc"), IDataset)
            Return Nothing
        End Function

        ''' <summary>Writes every table changed since it was loaded back to its file.</summary>
        Public Sub SaveAll()
            For Each t As StandInTable In StandInWorkspace.LoadedTables
                If t.Dirty Then t.Save()
            Next
        End Sub

        ''' <summary>Set by the host's editor: called with each object stored new, whatever the
        ''' workspace; the editor fires its event where it is editing.</summary>
        Public ObjectCreated As Action(Of IObject)

        ''' <summary>Set by the host program: its application (IApplication) and the document's
        ''' focus map (IMap), for the libraries that reach them without a hook.</summary>
        Public Property Application As Object
        Public Property FocusMap As Object

    End Module

End Namespace
