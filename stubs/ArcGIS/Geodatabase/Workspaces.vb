' Stand-in for the host's workspaces and feature datasets (ESRI.ArcGIS.Geodatabase): a workspace
' is a folder (a file or personal geodatabase one whose name ends .gdb / .mdb), a feature
' dataset a subfolder of a geodatabase, each table or feature class a .tab file, each raster an
' ASCII grid. One workspace object per folder and one table object per file for the whole run.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.StandIn

Namespace ESRI.ArcGIS.Geodatabase

    Public Enum StandInWorkspaceKind
        FileGeodatabase
        PersonalGeodatabase
        Folder
    End Enum

    ''' <summary>A workspace folder.</summary>
    Public Class StandInWorkspace
        Implements IWorkspace, IWorkspace2, IFeatureWorkspace, IWorkspaceEdit, IWorkspaceDomains, IWorkspaceDomains2, IDataset,
            ESRI.ArcGIS.DataSourcesRaster.IRasterWorkspace2

        Private Shared ReadOnly s_all As New Dictionary(Of String, StandInWorkspace)(StringComparer.OrdinalIgnoreCase)
        Private Shared ReadOnly s_tables As New Dictionary(Of String, StandInTable)(StringComparer.OrdinalIgnoreCase)

        Private ReadOnly m_path As String
        Private ReadOnly m_kind As StandInWorkspaceKind
        Private ReadOnly m_datasets As New Dictionary(Of String, StandInFeatureDataset)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly m_domains As New List(Of IDomain)
        Private m_editing As Boolean
        Private ReadOnly m_snapshots As New Dictionary(Of StandInTable, Snapshot)

        Private Class Snapshot
            Public Rows As SortedDictionary(Of Integer, Object())
            Public NextOID As Integer
            Public Dirty As Boolean
        End Class

        Private Sub New(ByVal path As String, ByVal kind As StandInWorkspaceKind)
            m_path = path
            m_kind = kind
        End Sub

        ' ---- paths ----

        ''' <summary>The path with `/` separators, absolute, without a trailing separator.</summary>
        Public Shared Function NormalizePath(ByVal path As String) As String
            Dim p As String = If(path, "").Trim().Replace("\"c, "/"c)
            If p = "" Then Return p
            If Not (p.Length > 1 AndAlso p(1) = ":"c) Then p = IO.Path.GetFullPath(p)
            p = p.Replace("\"c, "/"c)
            While p.Length > 1 AndAlso p.EndsWith("/")
                p = p.Substring(0, p.Length - 1)
            End While
            Return OwnCase(p)
        End Function

        ''' <summary>The path with each existing part spelled as on disk (the code names files
        ''' without regard to case).</summary>
        Private Shared Function OwnCase(ByVal p As String) As String
            If IO.Directory.Exists(p) OrElse IO.File.Exists(p) Then Return p
            Dim parent As String = IO.Path.GetDirectoryName(p)
            If String.IsNullOrEmpty(parent) OrElse parent = p Then Return p
            parent = OwnCase(parent.Replace("\"c, "/"c))
            Dim own As String = IO.Path.GetFileName(p)
            If IO.Directory.Exists(parent) Then
                Dim found As String = IO.Directory.GetFileSystemEntries(parent).Select(Function(e) IO.Path.GetFileName(e)).FirstOrDefault(Function(e) String.Equals(e, own, StringComparison.OrdinalIgnoreCase))
                If found IsNot Nothing Then own = found
            End If
            Return If(parent.EndsWith("/"), parent, parent & "/") & own
        End Function

        Friend Shared Function KindOf(ByVal path As String) As StandInWorkspaceKind
            If path.EndsWith(".gdb", StringComparison.OrdinalIgnoreCase) Then Return StandInWorkspaceKind.FileGeodatabase
            If path.EndsWith(".mdb", StringComparison.OrdinalIgnoreCase) Then Return StandInWorkspaceKind.PersonalGeodatabase
            Return StandInWorkspaceKind.Folder
        End Function

        ''' <summary>The workspace of an existing folder (one object per path); an error where the
        ''' folder is not there.</summary>
        Public Shared Function Open(ByVal path As String) As StandInWorkspace
            Dim p As String = NormalizePath(path)
            SyncLock s_all
                Dim ws As StandInWorkspace = Nothing
                If s_all.TryGetValue(p, ws) Then Return ws
                If Not IO.Directory.Exists(p) Then Throw New Runtime.InteropServices.COMException("Workspace not found: " & path, &H80040228)
                ws = New StandInWorkspace(p, KindOf(p))
                s_all(p) = ws
                Return ws
            End SyncLock
        End Function

        ''' <summary>Makes the folder (a geodatabase name gets its .gdb / .mdb ending) and opens it.</summary>
        Public Shared Function Create(ByVal parentDirectory As String, ByVal name As String, ByVal kind As StandInWorkspaceKind) As StandInWorkspace
            If kind = StandInWorkspaceKind.FileGeodatabase AndAlso Not name.EndsWith(".gdb", StringComparison.OrdinalIgnoreCase) Then name &= ".gdb"
            If kind = StandInWorkspaceKind.PersonalGeodatabase AndAlso Not name.EndsWith(".mdb", StringComparison.OrdinalIgnoreCase) Then name &= ".mdb"
            Dim p As String = NormalizePath(NormalizePath(parentDirectory) & "/" & name)
            IO.Directory.CreateDirectory(p)
            Return Open(p)
        End Function

        ''' <summary>Every table loaded in this run.</summary>
        Public Shared ReadOnly Property LoadedTables As IList(Of StandInTable)
            Get
                SyncLock s_all
                    Return s_tables.Values.ToList()
                End SyncLock
            End Get
        End Property

        Private ReadOnly Property IsGeodatabase As Boolean
            Get
                Return m_kind <> StandInWorkspaceKind.Folder
            End Get
        End Property

        Public ReadOnly Property Kind As StandInWorkspaceKind
            Get
                Return m_kind
            End Get
        End Property

        ' ---- tables by name ----

        ''' <summary>Strips a qualifier ("owner.name") and a file extension the code may give.</summary>
        Private Shared Function BareName(ByVal name As String) As String
            Dim n As String = If(name, "").Trim().Replace("\"c, "/"c)
            For Each ext As String In {".tab", ".shp", ".dbf"}
                If n.EndsWith(ext, StringComparison.OrdinalIgnoreCase) Then n = n.Substring(0, n.Length - ext.Length)
            Next
            Return n
        End Function

        ''' <summary>The feature dataset folders of a geodatabase.</summary>
        Private Function DatasetFolders() As List(Of String)
            If Not IsGeodatabase OrElse Not IO.Directory.Exists(m_path) Then Return New List(Of String)
            Return IO.Directory.GetDirectories(m_path).OrderBy(Function(d) d, StringComparer.OrdinalIgnoreCase).ToList()
        End Function

        ''' <summary>The .tab file of a table name: at the top, or in a feature dataset (a name
        ''' "dataset/name" looks there only); Nothing when there is none.</summary>
        Friend Function TableFile(ByVal name As String) As String
            Return FindTableFile(name)
        End Function

        Private Function FindTableFile(ByVal name As String) As String
            Dim n As String = BareName(name)
            If n.Contains("/") Then
                Dim f As String = NormalizePath(m_path & "/" & n & ".tab")
                Return If(IO.File.Exists(f), f, Nothing)
            End If
            If n.Contains(".") AndAlso Not IO.File.Exists(NormalizePath(m_path & "/" & n & ".tab")) Then n = n.Substring(n.LastIndexOf("."c) + 1)
            Dim top As String = NormalizePath(m_path & "/" & n & ".tab")
            If IO.File.Exists(top) Then Return top
            For Each d As String In DatasetFolders()
                Dim f As String = NormalizePath(d.Replace("\"c, "/"c) & "/" & n & ".tab")
                If IO.File.Exists(f) Then Return f
            Next
            Return Nothing
        End Function

        ''' <summary>The table object of a .tab file of this workspace (loaded once).</summary>
        Friend Function TableAt(ByVal file As String) As StandInTable
            Dim f As String = NormalizePath(file)
            SyncLock s_all
                Dim t As StandInTable = Nothing
                If s_tables.TryGetValue(f, t) AndAlso Not t.Deleted Then Return t
                Dim folder As String = NormalizePath(IO.Path.GetDirectoryName(f))
                Dim ds As StandInFeatureDataset = If(String.Equals(folder, m_path, StringComparison.OrdinalIgnoreCase), Nothing, DatasetObject(IO.Path.GetFileName(folder)))
                t = StandInTable.Load(Me, f, ds)
                s_tables(f) = t
                Return t
            End SyncLock
        End Function

        ''' <summary>The table or feature class of the name; Nothing when there is none.</summary>
        Public Function FindTable(ByVal name As String) As StandInTable
            Dim f As String = TableFile(name)
            Return If(f Is Nothing, Nothing, TableAt(f))
        End Function

        Private Function NotFound(ByVal name As String) As Exception
            Return New Runtime.InteropServices.COMException("The table " & name & " was not found in " & m_path & ".", &H80040351)
        End Function

        Friend Function DatasetObject(ByVal name As String) As StandInFeatureDataset
            Dim d As StandInFeatureDataset = Nothing
            If Not m_datasets.TryGetValue(name, d) Then
                d = New StandInFeatureDataset(Me, name)
                m_datasets(name) = d
            End If
            Return d
        End Function

        Friend ReadOnly Property Folder As String
            Get
                Return m_path
            End Get
        End Property

        ''' <summary>The tables and feature classes in a folder of this workspace.</summary>
        Friend Function TablesIn(ByVal folder As String) As List(Of StandInTable)
            If Not IO.Directory.Exists(folder) Then Return New List(Of StandInTable)
            Return IO.Directory.GetFiles(folder, "*.tab").OrderBy(Function(f) f, StringComparer.OrdinalIgnoreCase).Select(Function(f) TableAt(f)).ToList()
        End Function

        Friend Sub DropTable(ByVal t As StandInTable)
            If IO.File.Exists(t.FilePath) Then IO.File.Delete(t.FilePath)
            t.Deleted = True
            t.Dirty = False
            m_snapshots.Remove(t)
            SyncLock s_all
                s_tables.Remove(NormalizePath(t.FilePath))
            End SyncLock
        End Sub

        Friend Function MakeName() As IWorkspaceName
            Dim progId As String = "esriDataSourcesGDB.FileGDBWorkspaceFactory"
            If m_kind = StandInWorkspaceKind.PersonalGeodatabase Then progId = "esriDataSourcesGDB.AccessWorkspaceFactory"
            If m_kind = StandInWorkspaceKind.Folder Then progId = "esriDataSourcesFile.ShapefileWorkspaceFactory"
            Return New WorkspaceNameClass() With {.PathName = m_path, .WorkspaceFactoryProgID = progId}
        End Function

        ' ---- IWorkspace ----

        Public ReadOnly Property Type As esriWorkspaceType Implements IWorkspace.Type
            Get
                Return If(IsGeodatabase, esriWorkspaceType.esriLocalDatabaseWorkspace, esriWorkspaceType.esriFileSystemWorkspace)
            End Get
        End Property

        Public ReadOnly Property PathName As String Implements IWorkspace.PathName
            Get
                Return m_path
            End Get
        End Property

        Public ReadOnly Property WorkspaceFactory As IWorkspaceFactory Implements IWorkspace.WorkspaceFactory
            Get
                Select Case m_kind
                    Case StandInWorkspaceKind.FileGeodatabase : Return New ESRI.ArcGIS.DataSourcesGDB.FileGDBWorkspaceFactoryClass()
                    Case StandInWorkspaceKind.PersonalGeodatabase : Return New ESRI.ArcGIS.DataSourcesGDB.AccessWorkspaceFactoryClass()
                    Case Else : Return New ESRI.ArcGIS.DataSourcesFile.ShapefileWorkspaceFactoryClass()
                End Select
            End Get
        End Property

        ''' <summary>The datasets of the type at the top of the workspace (feature classes inside
        ''' feature datasets are the datasets' subsets).</summary>
        Public ReadOnly Property Datasets(ByVal datasetType As esriDatasetType) As IEnumDataset Implements IWorkspace.Datasets
            Get
                Return New DatasetList(DatasetsOf(datasetType))
            End Get
        End Property

        Friend Function DatasetsOf(ByVal datasetType As esriDatasetType) As List(Of IDataset)
            Dim list As New List(Of IDataset)
            Dim any As Boolean = datasetType = esriDatasetType.esriDTAny
            If any OrElse datasetType = esriDatasetType.esriDTFeatureDataset Then
                For Each d As String In DatasetFolders()
                    list.Add(DatasetObject(IO.Path.GetFileName(d)))
                Next
            End If
            If any OrElse datasetType = esriDatasetType.esriDTFeatureClass OrElse datasetType = esriDatasetType.esriDTTable Then
                For Each t As StandInTable In TablesIn(m_path)
                    If any OrElse (datasetType = esriDatasetType.esriDTFeatureClass) = (TypeOf t Is StandInFeatureClass) Then list.Add(t)
                Next
            End If
            If any OrElse datasetType = esriDatasetType.esriDTRasterDataset Then
                For Each n As String In RasterFiles.Names(m_path)
                    Dim r As IDataset = TryCast(RasterFiles.Open(m_path & "/" & n), IDataset)
                    If r IsNot Nothing Then list.Add(r)
                Next
            End If
            Return list
        End Function

        Public Function Exists() As Boolean Implements IWorkspace.Exists
            Return IO.Directory.Exists(m_path)
        End Function

        Public ReadOnly Property NameExists(ByVal datasetType As esriDatasetType, ByVal name As String) As Boolean Implements IWorkspace2.NameExists
            Get
                Dim n As String = BareName(name)
                Select Case datasetType
                    Case esriDatasetType.esriDTFeatureDataset
                        Return IsGeodatabase AndAlso IO.Directory.Exists(NormalizePath(m_path & "/" & n))
                    Case esriDatasetType.esriDTRasterDataset
                        Return RasterFiles.Names(m_path).Any(Function(r) String.Equals(r, n, StringComparison.OrdinalIgnoreCase))
                    Case esriDatasetType.esriDTTable, esriDatasetType.esriDTFeatureClass
                        ' table and feature class names share one name space
                        Return TableFile(n) IsNot Nothing
                    Case Else
                        Return TableFile(n) IsNot Nothing OrElse (IsGeodatabase AndAlso IO.Directory.Exists(NormalizePath(m_path & "/" & n))) OrElse
                            RasterFiles.Names(m_path).Any(Function(r) String.Equals(r, n, StringComparison.OrdinalIgnoreCase))
                End Select
            End Get
        End Property

        ' ---- IFeatureWorkspace ----

        Public Function OpenTable(ByVal name As String) As ITable Implements IFeatureWorkspace.OpenTable
            Dim t As StandInTable = FindTable(name)
            If t Is Nothing Then Throw NotFound(name)
            Return t
        End Function

        Public Function OpenFeatureClass(ByVal name As String) As IFeatureClass Implements IFeatureWorkspace.OpenFeatureClass
            Dim t As StandInFeatureClass = TryCast(FindTable(name), StandInFeatureClass)
            If t Is Nothing Then Throw NotFound(name)
            Return t
        End Function

        Public Function OpenFeatureDataset(ByVal name As String) As IFeatureDataset Implements IFeatureWorkspace.OpenFeatureDataset
            Dim n As String = BareName(name)
            Dim own As String = DatasetFolders().Select(Function(d) IO.Path.GetFileName(d)).FirstOrDefault(Function(d) String.Equals(d, n, StringComparison.OrdinalIgnoreCase))
            If own Is Nothing Then Throw New Runtime.InteropServices.COMException("The feature dataset " & name & " was not found.", &H80040351)
            Return DatasetObject(own)
        End Function

        ''' <summary>
        ''' The CLSID, EXTCLSID and configKeyword arguments are ignored in this stub. In ArcObjects
        ''' they choose the class and extension behind the table and its storage settings. Here
        ''' every table is a plain StandInTable written as a .tab file.
        ''' </summary>
        Public Function CreateTable(ByVal name As String, ByVal fields As IFields, ByVal CLSID As UID, ByVal EXTCLSID As UID, ByVal configKeyword As String) As ITable Implements IFeatureWorkspace.CreateTable
            Return NewTable(m_path, name, fields, Nothing, Nothing)
        End Function

        ''' <summary>
        ''' The CLSID, EXTCLSID, featureType and configKeyword arguments are ignored in this stub. A
        ''' shapeFieldName of Nothing falls back to "Shape". In ArcObjects the feature type and
        ''' class IDs decide the kind of feature class made, and the config keyword sets its
        ''' storage.
        ''' </summary>
        Public Function CreateFeatureClass(ByVal name As String, ByVal fields As IFields, ByVal CLSID As UID, ByVal EXTCLSID As UID, ByVal featureType As esriFeatureType, ByVal shapeFieldName As String, ByVal configKeyword As String) As IFeatureClass Implements IFeatureWorkspace.CreateFeatureClass
            Return CType(NewTable(m_path, name, fields, If(shapeFieldName, "Shape"), Nothing), IFeatureClass)
        End Function

        Public Function CreateFeatureDataset(ByVal name As String, ByVal spatialReference As ISpatialReference) As IFeatureDataset Implements IFeatureWorkspace.CreateFeatureDataset
            If Not IsGeodatabase Then Throw New Runtime.InteropServices.COMException("Feature datasets are made in geodatabases only.", &H80040351)
            Dim n As String = BareName(name)
            If IO.Directory.Exists(NormalizePath(m_path & "/" & n)) Then Throw New Runtime.InteropServices.COMException("The feature dataset " & name & " already exists.", &H80040352)
            IO.Directory.CreateDirectory(m_path & "/" & n)
            Dim d As StandInFeatureDataset = DatasetObject(n)
            d.SpatialRef = spatialReference
            Return d
        End Function

        ''' <summary>Makes a table (or, with a shape field, a feature class) in the folder from the
        ''' fields given (an object ID field is added where there is none) and writes its file.</summary>
        Friend Function NewTable(ByVal folder As String, ByVal name As String, ByVal fields As IFields, ByVal shapeFieldName As String, ByVal ds As StandInFeatureDataset) As StandInTable
            Dim n As String = BareName(name)
            If n = "" Then Throw New Runtime.InteropServices.COMException("A table needs a name.", &H80040352)
            If TableFile(n) IsNot Nothing Then Throw New Runtime.InteropServices.COMException("The table " & name & " already exists.", &H80040352)
            Dim file As String = NormalizePath(folder & "/" & n & ".tab")
            Dim isFeatures As Boolean = False
            If fields IsNot Nothing Then
                For i As Integer = 0 To fields.FieldCount - 1
                    If fields.Field(i) IsNot Nothing AndAlso fields.Field(i).Type = esriFieldType.esriFieldTypeGeometry Then isFeatures = True
                Next
            End If
            If shapeFieldName IsNot Nothing Then isFeatures = True
            Dim t As StandInTable = If(isFeatures, New StandInFeatureClass(Me, file, ds), New StandInTable(Me, file, ds))
            If fields IsNot Nothing Then
                For i As Integer = 0 To fields.FieldCount - 1
                    Dim f As IField = fields.Field(i)
                    If f Is Nothing Then Continue For
                    If TypeOf f Is IClone Then f = CType(CType(f, IClone).Clone(), IField)
                    t.FieldList.AddField(f)
                Next
            End If
            If t.OidIndex < 0 Then
                Dim oid As New FieldClass() With {.Name = If(m_kind = StandInWorkspaceKind.Folder, "FID", "OBJECTID"), .Type = esriFieldType.esriFieldTypeOID}
                Dim all As New List(Of IField) From {oid}
                For i As Integer = 0 To t.FieldList.FieldCount - 1
                    all.Add(t.FieldList.Field(i))
                Next
                t.FieldList.DeleteAllFields()
                For Each f As IField In all
                    t.FieldList.AddField(f)
                Next
            End If
            If isFeatures AndAlso CType(t, StandInFeatureClass).ShapeIndex < 0 Then
                t.FieldList.AddField(New FieldClass() With {.Name = shapeFieldName, .Type = esriFieldType.esriFieldTypeGeometry, .GeometryDef_2 = New GeometryDefClass() With {.GeometryType = esriGeometryType.esriGeometryPoint}})
            End If
            If isFeatures Then
                Dim sf As FieldClass = TryCast(t.FieldList.Field(CType(t, StandInFeatureClass).ShapeIndex), FieldClass)
                If sf IsNot Nothing AndAlso sf.GeometryDef Is Nothing Then sf.GeometryDef_2 = New GeometryDefClass() With {.GeometryType = esriGeometryType.esriGeometryPoint}
                Dim gd As GeometryDef = If(sf Is Nothing, Nothing, TryCast(sf.GeometryDef, GeometryDef))
                If gd IsNot Nothing AndAlso gd.SpatialReference Is Nothing Then gd.SpatialReference = If(If(ds Is Nothing, Nothing, ds.SpatialReference), SpatialReferences.Create(""))
            End If
            For i As Integer = 0 To t.FieldList.FieldCount - 1
                If t.FieldList.Field(i).Domain IsNot Nothing Then RegisterDomain(t.FieldList.Field(i).Domain)
            Next
            t.Save()
            SyncLock s_all
                s_tables(file) = t
            End SyncLock
            Return t
        End Function

        ' ---- IWorkspaceDomains ----

        ''' <summary>The workspace's domain of that name, or the one given, now known to the workspace.</summary>
        Friend Function RegisterDomain(ByVal d As IDomain) As IDomain
            Dim known As IDomain = m_domains.FirstOrDefault(Function(x) String.Equals(x.Name, d.Name, StringComparison.OrdinalIgnoreCase))
            If known IsNot Nothing Then Return known
            m_domains.Add(d)
            Return d
        End Function

        Friend Function DomainNamed(ByVal name As String) As IDomain
            Return m_domains.FirstOrDefault(Function(x) String.Equals(x.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>Loads every table so that the domains their files declare are known.</summary>
        Private Sub LoadAllTables()
            TablesIn(m_path)
            For Each d As String In DatasetFolders()
                TablesIn(d)
            Next
        End Sub

        Public ReadOnly Property DomainByName(ByVal domainName As String) As IDomain Implements IWorkspaceDomains.DomainByName
            Get
                LoadAllTables()
                Return DomainNamed(domainName)
            End Get
        End Property

        Public ReadOnly Property Domains As IEnumDomain Implements IWorkspaceDomains.Domains
            Get
                LoadAllTables()
                Return New DomainList(m_domains)
            End Get
        End Property

        ''' <summary>Adds the domain to the workspace (written with the tables whose fields use it).</summary>
        Public Function AddDomain(ByVal domain As IDomain) As Integer Implements IWorkspaceDomains.AddDomain
            LoadAllTables()
            If DomainNamed(domain.Name) IsNot Nothing Then Throw New Runtime.InteropServices.COMException("The domain " & domain.Name & " already exists.", &H80040352)
            m_domains.Add(domain)
            Return m_domains.Count
        End Function

        ' ---- IWorkspaceEdit ----

        Public Sub StartEditing(ByVal withUndoRedo As Boolean) Implements IWorkspaceEdit.StartEditing
            ' The withUndoRedo argument is ignored in this stub, so no undo/redo stack is kept. In
            ' ArcObjects that argument turns undo and redo support for the edit session on or off.
            If m_editing Then Return
            m_editing = True
            m_snapshots.Clear()
        End Sub

        ''' <summary>Ends the session: with save every table changed in it is written; without,
        ''' the tables go back to what they held when the session started. Starting a session
        ''' that runs, or stopping none, does nothing.</summary>
        Public Sub StopEditing(ByVal saveEdits As Boolean) Implements IWorkspaceEdit.StopEditing
            If Not m_editing Then Return
            m_editing = False
            For Each kv As KeyValuePair(Of StandInTable, Snapshot) In m_snapshots
                If saveEdits Then
                    kv.Key.Save()
                Else
                    kv.Key.Rows = kv.Value.Rows
                    kv.Key.NextOID = kv.Value.NextOID
                    kv.Key.Dirty = kv.Value.Dirty
                End If
            Next
            m_snapshots.Clear()
        End Sub

        ''' <summary>
        ''' Empty in this stub. In ArcObjects an edit operation groups the changes made between
        ''' StartEditOperation and StopEditOperation into one undoable unit. Here edits are only
        ''' tracked per session, through the snapshots taken in BeforeChange.
        ''' </summary>
        Public Sub StartEditOperation() Implements IWorkspaceEdit.StartEditOperation
        End Sub

        ''' <summary>
        ''' Empty in this stub. Stopping an edit operation commits nothing and adds no undo step;
        ''' changes are kept or rolled back only by StopEditing.
        ''' </summary>
        Public Sub StopEditOperation() Implements IWorkspaceEdit.StopEditOperation
        End Sub

        Public Function IsBeingEdited() As Boolean Implements IWorkspaceEdit.IsBeingEdited
            Return m_editing
        End Function

        Public Sub HasEdits(ByRef pHasEdits As Boolean) Implements IWorkspaceEdit.HasEdits
            pHasEdits = m_editing AndAlso m_snapshots.Count > 0
        End Sub

        ''' <summary>Keeps the table's rows as they were before the first change of an edit session.</summary>
        Friend Sub BeforeChange(ByVal t As StandInTable)
            If Not m_editing OrElse m_snapshots.ContainsKey(t) Then Return
            m_snapshots(t) = New Snapshot With {.Rows = New SortedDictionary(Of Integer, Object())(t.Rows.ToDictionary(Function(kv) kv.Key, Function(kv) CType(kv.Value.Clone(), Object()))),
                                                .NextOID = t.NextOID, .Dirty = t.Dirty}
        End Sub

        ' ---- IDataset ----

        Public ReadOnly Property Name As String Implements IDataset.Name
            Get
                Return IO.Path.GetFileName(m_path)
            End Get
        End Property

        Private ReadOnly Property DatasetType As esriDatasetType Implements IDataset.Type
            Get
                Return esriDatasetType.esriDTContainer
            End Get
        End Property

        Private ReadOnly Property OwnWorkspace As IWorkspace Implements IDataset.Workspace
            Get
                Return Me
            End Get
        End Property

        Public ReadOnly Property Subsets As IEnumDataset Implements IDataset.Subsets
            Get
                Return Datasets(esriDatasetType.esriDTAny)
            End Get
        End Property

        Public ReadOnly Property FullName As IName Implements IDataset.FullName
            Get
                Return MakeName()
            End Get
        End Property

        ''' <summary>Deletes the folder and everything in it.</summary>
        Public Sub Delete() Implements IDataset.Delete
            SyncLock s_all
                For Each t As StandInTable In s_tables.Values.ToList()
                    If t.Owner Is Me Then DropTable(t)
                Next
                s_all.Remove(m_path)
            End SyncLock
            If IO.Directory.Exists(m_path) Then IO.Directory.Delete(m_path, True)
        End Sub

        ' ---- IRasterWorkspace ----

        Public Function OpenRasterDataset(ByVal name As String) As IRasterDataset Implements ESRI.ArcGIS.DataSourcesRaster.IRasterWorkspace.OpenRasterDataset
            Return RasterFiles.Open(m_path & "/" & name.Replace("\"c, "/"c))
        End Function

    End Class

    ''' <summary>A feature dataset: a subfolder of a geodatabase holding feature classes.</summary>
    Public Class StandInFeatureDataset
        Implements IFeatureDataset, IGeoDataset

        Private ReadOnly m_owner As StandInWorkspace
        Private ReadOnly m_name As String
        Friend SpatialRef As ISpatialReference

        Friend Sub New(ByVal owner As StandInWorkspace, ByVal name As String)
            m_owner = owner
            m_name = name
        End Sub

        Friend ReadOnly Property Folder As String
            Get
                Return m_owner.Folder & "/" & m_name
            End Get
        End Property

        Public ReadOnly Property Name As String Implements IDataset.Name
            Get
                Return m_name
            End Get
        End Property

        Public ReadOnly Property Type As esriDatasetType Implements IDataset.Type
            Get
                Return esriDatasetType.esriDTFeatureDataset
            End Get
        End Property

        Public ReadOnly Property Workspace As IWorkspace Implements IDataset.Workspace
            Get
                Return m_owner
            End Get
        End Property

        ''' <summary>The feature classes of the dataset.</summary>
        Public ReadOnly Property Subsets As IEnumDataset Implements IDataset.Subsets
            Get
                Return New DatasetList(m_owner.TablesIn(Folder).Cast(Of IDataset)().ToList())
            End Get
        End Property

        Public ReadOnly Property FullName As IName Implements IDataset.FullName
            Get
                Return New FeatureDatasetNameClass() With {.Name = m_name, .WorkspaceName = m_owner.MakeName()}
            End Get
        End Property

        Public Sub Delete() Implements IDataset.Delete
            For Each t As StandInTable In m_owner.TablesIn(Folder)
                m_owner.DropTable(t)
            Next
            If IO.Directory.Exists(Folder) Then IO.Directory.Delete(Folder, True)
        End Sub

        ''' <summary>
        ''' The CLSID, EXTCLSID, featureType and configKeyword arguments are ignored here, as in the
        ''' workspace version. The class is made by NewTable in the dataset's folder. It takes the
        ''' dataset's spatial reference only where its shape field has none.
        ''' </summary>
        Public Function CreateFeatureClass(ByVal name As String, ByVal fields As IFields, ByVal CLSID As UID, ByVal EXTCLSID As UID, ByVal featureType As esriFeatureType, ByVal shapeFieldName As String, ByVal configKeyword As String) As IFeatureClass Implements IFeatureDataset.CreateFeatureClass
            IO.Directory.CreateDirectory(Folder)
            Return CType(m_owner.NewTable(Folder, name, fields, If(shapeFieldName, "Shape"), Me), IFeatureClass)
        End Function

        ''' <summary>The one given when it was made, else that of its first feature class.</summary>
        Public ReadOnly Property SpatialReference As ISpatialReference Implements IGeoDataset.SpatialReference
            Get
                ' A feature dataset in ArcObjects always has the spatial reference it was created
                ' with. This stub falls back to the first feature class found in the folder that
                ' has one. It returns Nothing when none was given and no such feature class
                ' exists.
                If SpatialRef IsNot Nothing Then Return SpatialRef
                For Each t As StandInTable In m_owner.TablesIn(Folder)
                    Dim fc As StandInFeatureClass = TryCast(t, StandInFeatureClass)
                    If fc IsNot Nothing AndAlso fc.SpatialReference IsNot Nothing Then Return fc.SpatialReference
                Next
                Return Nothing
            End Get
        End Property

        Public ReadOnly Property Extent As IEnvelope Implements IGeoDataset.Extent
            Get
                Dim env As IEnvelope = Nothing
                For Each t As StandInTable In m_owner.TablesIn(Folder)
                    Dim fc As StandInFeatureClass = TryCast(t, StandInFeatureClass)
                    If fc Is Nothing OrElse fc.Rows.Count = 0 Then Continue For
                    Dim e As IEnvelope = fc.Extent
                    If env Is Nothing Then
                        env = e
                    Else
                        env.PutCoords(Math.Min(env.XMin, e.XMin), Math.Min(env.YMin, e.YMin), Math.Max(env.XMax, e.XMax), Math.Max(env.YMax, e.YMax))
                    End If
                Next
                Return If(env, New EnvelopeClass())
            End Get
        End Property
    End Class

End Namespace
