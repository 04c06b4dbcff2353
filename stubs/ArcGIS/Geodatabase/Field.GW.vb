' Stand-in for the host's fields (ESRI.ArcGIS.Geodatabase): a field's name, alias, type and
' sizes; the fields of a table; a field is also a geoprocessing value (its name as text).
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing

Namespace ESRI.ArcGIS.Geodatabase

    Partial Public Interface IField
        ReadOnly Property Name As String
        ReadOnly Property AliasName As String
        ReadOnly Property Type As esriFieldType
        ReadOnly Property Length As Integer
        ReadOnly Property Precision As Integer
        ReadOnly Property Scale As Integer
        ReadOnly Property IsNullable As Boolean
        ReadOnly Property Editable As Boolean
        ReadOnly Property DefaultValue As Object
        ReadOnly Property GeometryDef As IGeometryDef
    End Interface

    Partial Public Interface IFieldEdit
        Inherits IField
        WriteOnly Property Name_2 As String
        WriteOnly Property AliasName_2 As String
        WriteOnly Property Type_2 As esriFieldType
        WriteOnly Property Length_2 As Integer
        WriteOnly Property Precision_2 As Integer
        WriteOnly Property Scale_2 As Integer
        WriteOnly Property IsNullable_2 As Boolean
        WriteOnly Property Editable_2 As Boolean
        WriteOnly Property DefaultValue_2 As Object
        WriteOnly Property GeometryDef_2 As IGeometryDef
    End Interface

    Partial Public Interface IGeometryDef
        ReadOnly Property GeometryType As ESRI.ArcGIS.Geometry.esriGeometryType
        ReadOnly Property HasZ As Boolean
        ReadOnly Property HasM As Boolean
        ReadOnly Property SpatialReference As ESRI.ArcGIS.Geometry.ISpatialReference
    End Interface

    ''' <summary>A field: plain state set through IFieldEdit; as a geoprocessing value its text is
    ''' the field's name.</summary>
    Partial Public Class FieldClass
        Inherits GPValueBase
        Implements IFieldEdit

        Public Property Name As String = ""
        Public Property AliasName As String = ""
        Public Property Type As esriFieldType = esriFieldType.esriFieldTypeString
        Public Property Length As Integer
        Public Property Precision As Integer
        Public Property Scale As Integer
        Public Property IsNullable As Boolean = True
        Public Property Editable As Boolean = True
        Public Property DefaultValue As Object
        Public Property GeometryDef As IGeometryDef

        Protected Overrides Function NewDataType() As IGPDataType
            Return New FieldTypeClass()
        End Function

        Public Overrides Function GetAsText() As String
            Return Name
        End Function

        Public Overrides Function SetAsText(ByVal text As String) As IGPMessage
            Name = If(text, "")
            Return New GPMessageClass()
        End Function

        Private ReadOnly Property IField_Name As String Implements IField.Name
            Get
                Return Name
            End Get
        End Property

        Private ReadOnly Property IField_AliasName As String Implements IField.AliasName
            Get
                Return If(AliasName = "", Name, AliasName)
            End Get
        End Property

        Private ReadOnly Property IField_Type As esriFieldType Implements IField.Type
            Get
                Return Type
            End Get
        End Property

        Private ReadOnly Property IField_Length As Integer Implements IField.Length
            Get
                Return Length
            End Get
        End Property

        Private ReadOnly Property IField_Precision As Integer Implements IField.Precision
            Get
                Return Precision
            End Get
        End Property

        Private ReadOnly Property IField_Scale As Integer Implements IField.Scale
            Get
                Return Scale
            End Get
        End Property

        Private ReadOnly Property IField_IsNullable As Boolean Implements IField.IsNullable
            Get
                Return IsNullable
            End Get
        End Property

        Private ReadOnly Property IField_Editable As Boolean Implements IField.Editable
            Get
                Return Editable
            End Get
        End Property

        Private ReadOnly Property IField_DefaultValue As Object Implements IField.DefaultValue
            Get
                Return DefaultValue
            End Get
        End Property

        Private ReadOnly Property IField_GeometryDef As IGeometryDef Implements IField.GeometryDef
            Get
                Return GeometryDef
            End Get
        End Property

        Private WriteOnly Property Name_2 As String Implements IFieldEdit.Name_2
            Set(ByVal value As String)
                Name = value
            End Set
        End Property

        Private WriteOnly Property AliasName_2 As String Implements IFieldEdit.AliasName_2
            Set(ByVal value As String)
                AliasName = value
            End Set
        End Property

        Private WriteOnly Property Type_2 As esriFieldType Implements IFieldEdit.Type_2
            Set(ByVal value As esriFieldType)
                Type = value
            End Set
        End Property

        Private WriteOnly Property Length_2 As Integer Implements IFieldEdit.Length_2
            Set(ByVal value As Integer)
                Length = value
            End Set
        End Property

        Private WriteOnly Property Precision_2 As Integer Implements IFieldEdit.Precision_2
            Set(ByVal value As Integer)
                Precision = value
            End Set
        End Property

        Private WriteOnly Property Scale_2 As Integer Implements IFieldEdit.Scale_2
            Set(ByVal value As Integer)
                Scale = value
            End Set
        End Property

        Private WriteOnly Property IsNullable_2 As Boolean Implements IFieldEdit.IsNullable_2
            Set(ByVal value As Boolean)
                IsNullable = value
            End Set
        End Property

        Private WriteOnly Property Editable_2 As Boolean Implements IFieldEdit.Editable_2
            Set(ByVal value As Boolean)
                Editable = value
            End Set
        End Property

        Private WriteOnly Property DefaultValue_2 As Object Implements IFieldEdit.DefaultValue_2
            Set(ByVal value As Object)
                DefaultValue = value
            End Set
        End Property

        Private WriteOnly Property GeometryDef_2 As IGeometryDef Implements IFieldEdit.GeometryDef_2
            Set(ByVal value As IGeometryDef)
                GeometryDef = value
            End Set
        End Property
    End Class

    Public Class Field
        Inherits FieldClass
    End Class

    Partial Public Interface IFields
        ReadOnly Property FieldCount As Integer
        ReadOnly Property Field(ByVal index As Integer) As IField
        Function FindField(ByVal Name As String) As Integer
        Function FindFieldByAliasName(ByVal Name As String) As Integer
    End Interface

    Partial Public Interface IFieldsEdit
        Inherits IFields
        WriteOnly Property FieldCount_2 As Integer
        WriteOnly Property Field_2(ByVal index As Integer) As IField
        Sub AddField(ByVal Field As IField)
        Sub DeleteField(ByVal Field As IField)
        Sub DeleteAllFields()
    End Interface

    ''' <summary>The fields of a table, found by name without regard to case.</summary>
    Public Class FieldsClass
        Implements IFieldsEdit, IClone

        Private m_fields As New List(Of IField)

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

        Public Function FindField(ByVal Name As String) As Integer Implements IFields.FindField
            If Name Is Nothing Then Return -1
            Dim n As String = Name
            If n.Contains(".") AndAlso Not m_fields.Any(Function(f) String.Equals(f.Name, n, StringComparison.OrdinalIgnoreCase)) Then n = n.Substring(n.LastIndexOf("."c) + 1)
            Return m_fields.FindIndex(Function(f) String.Equals(f.Name, n, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Function FindFieldByAliasName(ByVal Name As String) As Integer Implements IFields.FindFieldByAliasName
            Return m_fields.FindIndex(Function(f) String.Equals(f.AliasName, Name, StringComparison.OrdinalIgnoreCase))
        End Function

        Public WriteOnly Property FieldCount_2 As Integer Implements IFieldsEdit.FieldCount_2
            Set(ByVal value As Integer)
                While m_fields.Count < value
                    m_fields.Add(Nothing)
                End While
                While m_fields.Count > value
                    m_fields.RemoveAt(m_fields.Count - 1)
                End While
            End Set
        End Property

        Public WriteOnly Property Field_2(ByVal index As Integer) As IField Implements IFieldsEdit.Field_2
            Set(ByVal value As IField)
                m_fields(index) = value
            End Set
        End Property

        Public Sub AddField(ByVal Field As IField) Implements IFieldsEdit.AddField
            m_fields.Add(Field)
        End Sub

        Public Sub DeleteField(ByVal Field As IField) Implements IFieldsEdit.DeleteField
            m_fields.Remove(Field)
        End Sub

        Public Sub DeleteAllFields() Implements IFieldsEdit.DeleteAllFields
            m_fields.Clear()
        End Sub

        Public Function Clone() As IClone Implements IClone.Clone
            Dim c As New FieldsClass()
            c.m_fields = New List(Of IField)(m_fields)
            Return c
        End Function

        Public Sub Assign(ByVal src As IClone) Implements IClone.Assign
            m_fields = New List(Of IField)(CType(src, FieldsClass).m_fields)
        End Sub

        Public Function IsEqual(ByVal other As IClone) As Boolean Implements IClone.IsEqual
            Return other Is Me
        End Function

        Public Function IsIdentical(ByVal other As IClone) As Boolean Implements IClone.IsIdentical
            Return other Is Me
        End Function
    End Class

    Public Class Fields
        Inherits FieldsClass
    End Class

End Namespace
