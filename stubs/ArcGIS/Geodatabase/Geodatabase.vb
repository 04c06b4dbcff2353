' Stand-in for the host's geodatabase library (ESRI.ArcGIS.Geodatabase): the contracts of
' workspaces, datasets, tables, rows, fields, cursors, filters, domains and versions.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry

Namespace ESRI.ArcGIS.Geodatabase

    Partial Public Interface IWorkspace
        ReadOnly Property Type As esriWorkspaceType
        ReadOnly Property PathName As String
        ReadOnly Property WorkspaceFactory As IWorkspaceFactory
        ReadOnly Property Datasets(ByVal datasetType As esriDatasetType) As IEnumDataset
        Function Exists() As Boolean
    End Interface

    Partial Public Interface IFeatureWorkspace
        Function OpenTable(ByVal name As String) As ITable
        Function OpenFeatureClass(ByVal name As String) As IFeatureClass
        Function OpenFeatureDataset(ByVal name As String) As IFeatureDataset
        Function CreateTable(ByVal name As String, ByVal fields As IFields, ByVal CLSID As UID, ByVal EXTCLSID As UID, ByVal configKeyword As String) As ITable
        Function CreateFeatureClass(ByVal name As String, ByVal fields As IFields, ByVal CLSID As UID, ByVal EXTCLSID As UID, ByVal featureType As esriFeatureType, ByVal shapeFieldName As String, ByVal configKeyword As String) As IFeatureClass
        Function CreateFeatureDataset(ByVal name As String, ByVal spatialReference As ISpatialReference) As IFeatureDataset
    End Interface

    Partial Public Interface IWorkspaceEdit
        Sub StartEditing(ByVal withUndoRedo As Boolean)
        Sub StopEditing(ByVal saveEdits As Boolean)
        Sub StartEditOperation()
        Sub StopEditOperation()
        Function IsBeingEdited() As Boolean
    End Interface

    Partial Public Interface IWorkspaceDomains
        ReadOnly Property DomainByName(ByVal domainName As String) As IDomain
        ReadOnly Property Domains As IEnumDomain
        Function AddDomain(ByVal domain As IDomain) As Integer
    End Interface

    Partial Public Interface IVersion
        ReadOnly Property VersionName As String
        Sub RefreshVersion()
    End Interface

    Partial Public Interface IVersionEdit3
        Function Reconcile3(ByVal targetVersionName As String, ByVal abortIfConflicts As Boolean, ByVal childWins As Boolean) As Boolean
    End Interface

    Partial Public Interface IWorkspaceFactory
        ReadOnly Property WorkspaceType As esriWorkspaceType
        Function OpenFromFile(ByVal fileName As String, ByVal hWnd As Integer) As IWorkspace
        Function Open(ByVal connectionProperties As IPropertySet, ByVal hWnd As Integer) As IWorkspace
        Function Create(ByVal parentDirectory As String, ByVal name As String, ByVal connectionProperties As IPropertySet, ByVal hWnd As Integer) As IWorkspaceName
    End Interface

    Partial Public Interface IDataset
        ReadOnly Property Name As String
        ReadOnly Property Type As esriDatasetType
        ReadOnly Property Workspace As IWorkspace
        ReadOnly Property Subsets As IEnumDataset
        ReadOnly Property FullName As IName
        Sub Delete()
    End Interface

    Partial Public Interface IGeoDataset
        ReadOnly Property SpatialReference As ISpatialReference
        ReadOnly Property Extent As IEnvelope
    End Interface

    Partial Public Interface IEnumDataset
        Function [Next]() As IDataset
        Sub Reset()
    End Interface

    Partial Public Interface IFeatureDataset
        Inherits IDataset
        Function CreateFeatureClass(ByVal name As String, ByVal fields As IFields, ByVal CLSID As UID, ByVal EXTCLSID As UID, ByVal featureType As esriFeatureType, ByVal shapeFieldName As String, ByVal configKeyword As String) As IFeatureClass
    End Interface

    Partial Public Interface IClass
        ReadOnly Property Fields As IFields
        ReadOnly Property CLSID As UID
        ReadOnly Property EXTCLSID As UID
        ReadOnly Property OIDFieldName As String
        ReadOnly Property HasOID As Boolean
        Function FindField(ByVal name As String) As Integer
        Sub AddField(ByVal field As IField)
        Sub DeleteField(ByVal field As IField)
    End Interface

    Partial Public Interface IObjectClass
        Inherits IClass
        ReadOnly Property AliasName As String
    End Interface

    Partial Public Interface IFeatureClass
        Inherits IObjectClass
        ReadOnly Property ShapeType As esriGeometryType
        ReadOnly Property ShapeFieldName As String
        ReadOnly Property FeatureType As esriFeatureType
        ReadOnly Property FeatureDataset As IFeatureDataset
        Function CreateFeature() As IFeature
        Function GetFeature(ByVal ID As Integer) As IFeature
        Function Search(ByVal filter As IQueryFilter, ByVal Recycling As Boolean) As IFeatureCursor
        Function Insert(ByVal useBuffering As Boolean) As IFeatureCursor
        Function CreateFeatureBuffer() As IFeatureBuffer
        Function FeatureCount(ByVal filter As IQueryFilter) As Integer
        Function [Select](ByVal filter As IQueryFilter, ByVal selType As esriSelectionType, ByVal selOption As esriSelectionOption, ByVal selectionContainer As IWorkspace) As ISelectionSet
    End Interface

    Partial Public Interface ITable
        Inherits IClass
        Function CreateRow() As IRow
        Function Search(ByVal filter As IQueryFilter, ByVal Recycling As Boolean) As ICursor
        Function Update(ByVal filter As IQueryFilter, ByVal Recycling As Boolean) As ICursor
        Function Insert(ByVal useBuffering As Boolean) As ICursor
        Function CreateRowBuffer() As IRowBuffer
        Function RowCount(ByVal filter As IQueryFilter) As Integer
        Sub DeleteSearchedRows(ByVal filter As IQueryFilter)
        Function [Select](ByVal filter As IQueryFilter, ByVal selType As esriSelectionType, ByVal selOption As esriSelectionOption, ByVal selectionContainer As IWorkspace) As ISelectionSet
    End Interface

    Partial Public Interface IRowBuffer
        Property Value(ByVal index As Integer) As Object
        ReadOnly Property Fields As IFields
    End Interface

    Partial Public Interface IRow
        Inherits IRowBuffer
        ReadOnly Property OID As Integer
        ReadOnly Property HasOID As Boolean
        ReadOnly Property Table As ITable
        Sub Store()
        Sub Delete()
    End Interface

    Partial Public Interface IObject
        Inherits IRow
        ReadOnly Property [Class] As IObjectClass
    End Interface

    Partial Public Interface IFeature
        Inherits IObject
        Property Shape As IGeometry
        ReadOnly Property ShapeCopy As IGeometry
        ReadOnly Property Extent As IEnvelope
    End Interface

    Partial Public Interface IFeatureBuffer
        Inherits IRowBuffer
        Property Shape As IGeometry
    End Interface

    Partial Public Interface ICursor
        ReadOnly Property Fields As IFields
        Function NextRow() As IRow
        Function FindField(ByVal name As String) As Integer
        ''' <summary>
        ''' Unlike the host's ICursor, this contract declares no DeleteRow, so rows are removed
        ''' through IRow.Delete or ITable.DeleteSearchedRows.
        ''' </summary>
        Sub UpdateRow(ByVal row As IRow)
        Function InsertRow(ByVal buffer As IRowBuffer) As Object
        Sub Flush()
    End Interface

    Partial Public Interface IFeatureCursor
        ''' <summary>
        ''' Unlike the host's IFeatureCursor, this contract declares no UpdateFeature or
        ''' DeleteFeature, so features are changed through ICursor.UpdateRow or the feature's own
        ''' Store and Delete.
        ''' </summary>
        ReadOnly Property Fields As IFields
        Function NextFeature() As IFeature
        Function FindField(ByVal name As String) As Integer
        Function InsertFeature(ByVal buffer As IFeatureBuffer) As Object
        Sub Flush()
    End Interface

    Partial Public Interface IFields
        ReadOnly Property FieldCount As Integer
        ReadOnly Property Field(ByVal index As Integer) As IField
        Function FindField(ByVal name As String) As Integer
        Function FindFieldByAliasName(ByVal name As String) As Integer
    End Interface

    Partial Public Interface IFieldsEdit
        Inherits IFields
        Sub AddField(ByVal field As IField)
        Sub DeleteField(ByVal field As IField)
        Sub DeleteAllFields()
    End Interface

    Partial Public Interface IField
        Property Name As String
        Property AliasName As String
        Property Type As esriFieldType
        ReadOnly Property Length As Integer
        ReadOnly Property Precision As Integer
        ReadOnly Property Scale As Integer
        ReadOnly Property Editable As Boolean
        ReadOnly Property Required As Boolean
        ReadOnly Property DefaultValue As Object
        ReadOnly Property Domain As IDomain
        ReadOnly Property GeometryDef As IGeometryDef
    End Interface

    Partial Public Interface IFieldEdit
        Inherits IField
        WriteOnly Property Name_2 As String
        WriteOnly Property AliasName_2 As String
        WriteOnly Property Type_2 As esriFieldType
        WriteOnly Property Length_2 As Integer
        WriteOnly Property Domain_2 As IDomain
        WriteOnly Property GeometryDef_2 As IGeometryDef
    End Interface

    Partial Public Interface IQueryFilter
        Property WhereClause As String
        Property SubFields As String
    End Interface

    Partial Public Interface ISpatialFilter
        Inherits IQueryFilter
        Property Geometry As IGeometry
        Property GeometryField As String
        Property SpatialRel As esriSpatialRelEnum
    End Interface

    Partial Public Interface ISelectionSet
        ReadOnly Property Count As Integer
        ReadOnly Property Target As ITable
        Sub Add(ByVal OID As Integer)
        Sub Search(ByVal queryFilter As IQueryFilter, ByVal Recycling As Boolean, <Runtime.InteropServices.Out> ByRef cursor As ICursor)
        Function [Select](ByVal filter As IQueryFilter, ByVal selType As esriSelectionType, ByVal selOption As esriSelectionOption, ByVal selectionContainer As IWorkspace) As ISelectionSet
    End Interface

    Partial Public Interface IDomain
        Property Name As String
        Property Description As String
        Property FieldType As esriFieldType
        ReadOnly Property Type As esriDomainType
    End Interface

    Partial Public Interface ICodedValueDomain
        Inherits IDomain
        ReadOnly Property CodeCount As Integer
        ReadOnly Property Name(ByVal index As Integer) As String
        ReadOnly Property Value(ByVal index As Integer) As Object
        Sub AddCode(ByVal value As Object, ByVal name As String)
    End Interface

    Partial Public Interface IRangeDomain
        Inherits IDomain
        Property MinValue As Object
        Property MaxValue As Object
    End Interface

    Partial Public Interface IEnumDomain
        Function [Next]() As IDomain
        Sub Reset()
    End Interface

    Partial Public Interface ISubtypes
        ReadOnly Property HasSubtype As Boolean
        ReadOnly Property SubtypeFieldName As String
        ReadOnly Property Subtypes As IEnumSubtype
        ReadOnly Property Domain(ByVal subtypeCode As Integer, ByVal fieldName As String) As IDomain
    End Interface

    Partial Public Interface IEnumSubtype
        Function [Next](<Runtime.InteropServices.Out> ByRef subtypeCode As Integer) As String
        Sub Reset()
    End Interface

    Partial Public Interface IDatasetName
        Inherits IName
        Property Name As String
        Property WorkspaceName As IWorkspaceName
    End Interface

    Partial Public Interface IFeatureClassName
        Inherits IDatasetName
        Property FeatureDatasetName As IDatasetName
        Property FeatureType As esriFeatureType
        Property ShapeFieldName As String
        Property ShapeType As esriGeometryType
    End Interface

    Partial Public Interface IWorkspaceName
        Inherits IName
        Property PathName As String
        Property WorkspaceFactoryProgID As String
    End Interface

    Partial Public Interface IGeometryDef
        ReadOnly Property GeometryType As esriGeometryType
        ReadOnly Property SpatialReference As ISpatialReference
        ReadOnly Property HasZ As Boolean
        ReadOnly Property HasM As Boolean
    End Interface

    Partial Public Interface IRasterDataset
        Function CreateDefaultRaster() As IRaster
    End Interface

    Partial Public Interface IRaster
        Function CreateCursor() As IRasterCursor
    End Interface

    ''' <summary>Walks a raster block by block, from the top left.</summary>
    Partial Public Interface IRasterCursor
        ReadOnly Property PixelBlock As IPixelBlock
        ReadOnly Property TopLeft As IPnt
        Function [Next]() As Boolean
        Sub Reset()
    End Interface

    Partial Public Interface IPixelBlock
        ReadOnly Property Width As Integer
        ReadOnly Property Height As Integer
        Function GetVal(ByVal plane As Integer, ByVal x As Integer, ByVal y As Integer) As Object
    End Interface

End Namespace
