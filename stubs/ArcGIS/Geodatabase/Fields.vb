' Stand-in for the host's field and filter coclasses (ESRI.ArcGIS.Geodatabase): Fields, Field,
' QueryFilter and SpatialFilter hold plain state.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry

Namespace ESRI.ArcGIS.Geodatabase

    Partial Public Class Field
        Implements IField, IFieldEdit, IClone

        Private m_name As String = ""
        Private m_alias As String = ""
        Private m_type As esriFieldType = esriFieldType.esriFieldTypeString
        Private m_length As Integer
        Private m_precision As Integer
        Private m_scale As Integer
        Private m_editable As Boolean = True
        Private m_required As Boolean
        Private m_default As Object
        Private m_domain As IDomain
        Private m_geometryDef As IGeometryDef

        Public Property Name As String Implements IField.Name
            Get
                Return m_name
            End Get
            Set(ByVal value As String)
                m_name = value
            End Set
        End Property
        Public WriteOnly Property Name_2 As String Implements IFieldEdit.Name_2
            Set(ByVal value As String)
                m_name = value
            End Set
        End Property

        ''' <summary>The alias; the name while none is set.</summary>
        Public Property AliasName As String Implements IField.AliasName
            Get
                Return If(m_alias <> "", m_alias, m_name)
            End Get
            Set(ByVal value As String)
                m_alias = value
            End Set
        End Property
        Public WriteOnly Property AliasName_2 As String Implements IFieldEdit.AliasName_2
            Set(ByVal value As String)
                m_alias = value
            End Set
        End Property

        Public Property Type As esriFieldType Implements IField.Type
            Get
                Return m_type
            End Get
            Set(ByVal value As esriFieldType)
                Type_2 = value
            End Set
        End Property
        Public WriteOnly Property Type_2 As esriFieldType Implements IFieldEdit.Type_2
            Set(ByVal value As esriFieldType)
                m_type = value
                If value = esriFieldType.esriFieldTypeOID Then m_editable = False : m_required = True
            End Set
        End Property

        Public ReadOnly Property Length As Integer Implements IField.Length
            Get
                Return m_length
            End Get
        End Property
        Public WriteOnly Property Length_2 As Integer Implements IFieldEdit.Length_2
            Set(ByVal value As Integer)
                m_length = value
            End Set
        End Property

        Public ReadOnly Property Precision As Integer Implements IField.Precision
            Get
                Return m_precision
            End Get
        End Property

        Public ReadOnly Property Scale As Integer Implements IField.Scale
            Get
                Return m_scale
            End Get
        End Property

        Public ReadOnly Property Editable As Boolean Implements IField.Editable
            Get
                Return m_editable
            End Get
        End Property

        Public ReadOnly Property Required As Boolean Implements IField.Required
            Get
                Return m_required
            End Get
        End Property

        Public ReadOnly Property DefaultValue As Object Implements IField.DefaultValue
            Get
                Return m_default
            End Get
        End Property

        Public ReadOnly Property Domain As IDomain Implements IField.Domain
            Get
                Return m_domain
            End Get
        End Property
        Public WriteOnly Property Domain_2 As IDomain Implements IFieldEdit.Domain_2
            Set(ByVal value As IDomain)
                m_domain = value
            End Set
        End Property

        Public ReadOnly Property GeometryDef As IGeometryDef Implements IField.GeometryDef
            Get
                Return m_geometryDef
            End Get
        End Property
        Public WriteOnly Property GeometryDef_2 As IGeometryDef Implements IFieldEdit.GeometryDef_2
            Set(ByVal value As IGeometryDef)
                m_geometryDef = value
            End Set
        End Property

        Public Function Clone() As IClone Implements IClone.Clone
            Return CType(MemberwiseClone(), IClone)
        End Function
    End Class

    Partial Public Class FieldClass
        Inherits Field
    End Class

    ''' <summary>An ordered list of fields; names are found without regard to case.</summary>
    Partial Public Class Fields
        Implements IFields, IFieldsEdit, IClone

        Private ReadOnly m_fields As New List(Of IField)

        Public ReadOnly Property FieldCount As Integer Implements IFields.FieldCount
            Get
                Return m_fields.Count
            End Get
        End Property

        Public ReadOnly Property Field(ByVal index As Integer) As IField Implements IFields.Field
            Get
                Return m_fields(index)
            End Get
        End Property

        Public Function FindField(ByVal name As String) As Integer Implements IFields.FindField
            For i As Integer = 0 To m_fields.Count - 1
                If m_fields(i) IsNot Nothing AndAlso String.Equals(m_fields(i).Name, name, StringComparison.OrdinalIgnoreCase) Then Return i
            Next
            Return -1
        End Function

        Public Function FindFieldByAliasName(ByVal name As String) As Integer Implements IFields.FindFieldByAliasName
            For i As Integer = 0 To m_fields.Count - 1
                If m_fields(i) IsNot Nothing AndAlso String.Equals(m_fields(i).AliasName, name, StringComparison.OrdinalIgnoreCase) Then Return i
            Next
            Return -1
        End Function

        Public Sub AddField(ByVal field As IField) Implements IFieldsEdit.AddField
            m_fields.Add(field)
        End Sub

        Public Sub DeleteField(ByVal field As IField) Implements IFieldsEdit.DeleteField
            m_fields.Remove(field)
        End Sub

        Public Sub DeleteAllFields() Implements IFieldsEdit.DeleteAllFields
            m_fields.Clear()
        End Sub

        ''' <summary>A copy holding copies of the fields.</summary>
        Public Function Clone() As IClone Implements IClone.Clone
            Dim c As New FieldsClass
            For Each f As IField In m_fields
                c.m_fields.Add(If(TypeOf f Is IClone, CType(CType(f, IClone).Clone(), IField), f))
            Next
            Return c
        End Function
    End Class

    Partial Public Class FieldsClass
        Inherits Fields
    End Class

    Partial Public Class QueryFilter
        Implements IQueryFilter

        Public Property WhereClause As String = "" Implements IQueryFilter.WhereClause
        Public Property SubFields As String = "*" Implements IQueryFilter.SubFields
    End Class

    Partial Public Class QueryFilterClass
        Inherits QueryFilter
    End Class

    Partial Public Class SpatialFilter
        Implements ISpatialFilter

        Public Property WhereClause As String = "" Implements IQueryFilter.WhereClause
        Public Property SubFields As String = "*" Implements IQueryFilter.SubFields
        Public Property Geometry As IGeometry Implements ISpatialFilter.Geometry
        Public Property GeometryField As String = "" Implements ISpatialFilter.GeometryField
        Public Property SpatialRel As esriSpatialRelEnum = esriSpatialRelEnum.esriSpatialRelIntersects Implements ISpatialFilter.SpatialRel
    End Class

End Namespace

Namespace ESRI.ArcGIS.Geodatabase

    ''' <summary>The name of a workspace: its path and the factory that opens it.</summary>
    Partial Public Class WorkspaceName
        Implements IWorkspaceName

        Public Property PathName As String = "" Implements IWorkspaceName.PathName
        Public Property WorkspaceFactoryProgID As String = "" Implements IWorkspaceName.WorkspaceFactoryProgID

        ''' <summary>The workspace at the path.</summary>
        Public Function Open() As Object Implements IName.Open
            ' Chooses the factory only by whether the ProgID contains "Sde", and opens that one
            ' with no connection properties. ArcObjects instead opens the workspace through the
            ' factory named by the ProgID, using the name's path or connection properties.
            If WorkspaceFactoryProgID IsNot Nothing AndAlso WorkspaceFactoryProgID.IndexOf("Sde", StringComparison.OrdinalIgnoreCase) >= 0 Then
                Return New ESRI.ArcGIS.DataSourcesGDB.SdeWorkspaceFactory().Open(Nothing, 0)
            End If
            Return StandInWorkspace.Open(PathName)
        End Function
    End Class

    Partial Public Class WorkspaceNameClass
        Inherits WorkspaceName
    End Class

    ''' <summary>The name of a feature class (made or still to be made).</summary>
    Partial Public Class FeatureClassName
        Implements IFeatureClassName

        Public Property Name As String = "" Implements IDatasetName.Name
        Public Property WorkspaceName As IWorkspaceName Implements IDatasetName.WorkspaceName
        Public Property FeatureDatasetName As IDatasetName Implements IFeatureClassName.FeatureDatasetName
        Public Property FeatureType As esriFeatureType = esriFeatureType.esriFTSimple Implements IFeatureClassName.FeatureType
        Public Property ShapeFieldName As String = "Shape" Implements IFeatureClassName.ShapeFieldName
        Public Property ShapeType As esriGeometryType Implements IFeatureClassName.ShapeType

        ''' <summary>The feature class of that name in the workspace.</summary>
        Public Function Open() As Object Implements IName.Open
            Dim ws As IFeatureWorkspace = CType(WorkspaceName.Open(), IFeatureWorkspace)
            If FeatureDatasetName IsNot Nothing Then Return ws.OpenFeatureClass(FeatureDatasetName.Name & "/" & Name)
            Return ws.OpenFeatureClass(Name)
        End Function
    End Class

    Partial Public Class FeatureClassNameClass
        Inherits FeatureClassName
    End Class

    ''' <summary>The name of a table.</summary>
    Partial Public Class TableName
        Implements IDatasetName

        Public Property Name As String = "" Implements IDatasetName.Name
        Public Property WorkspaceName As IWorkspaceName Implements IDatasetName.WorkspaceName

        Public Function Open() As Object Implements IName.Open
            Return CType(WorkspaceName.Open(), IFeatureWorkspace).OpenTable(Name)
        End Function
    End Class

    Partial Public Class TableNameClass
        Inherits TableName
    End Class

    ''' <summary>The name of a feature dataset.</summary>
    Partial Public Class FeatureDatasetName
        Implements IDatasetName, IFeatureDatasetName

        Public Property Name As String = "" Implements IDatasetName.Name
        Public Property WorkspaceName As IWorkspaceName Implements IDatasetName.WorkspaceName

        Public Function Open() As Object Implements IName.Open
            Return CType(WorkspaceName.Open(), IFeatureWorkspace).OpenFeatureDataset(Name)
        End Function
    End Class

    Partial Public Class FeatureDatasetNameClass
        Inherits FeatureDatasetName
    End Class

End Namespace
