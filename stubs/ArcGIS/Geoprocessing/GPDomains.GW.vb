' Stand-in for the host's geoprocessing domains (ESRI.ArcGIS.Geoprocessing): the allowed field
' types, geometry types, file extensions, workspace types, coded values and numeric ranges of a
' parameter; MemberOf tells whether a value is allowed.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Namespace ESRI.ArcGIS.Geoprocessing

    Partial Public Interface IGPDomain
        Function MemberOf(ByVal value As IGPValue) As IGPMessage
        Function FindValue(ByVal text As String) As IGPValue
    End Interface

    ''' <summary>The plain domain: every value is a member.</summary>
    Partial Public MustInherit Class GPDomainBase
        Implements IGPDomain

        Public Overridable Function MemberOf(ByVal value As IGPValue) As IGPMessage Implements IGPDomain.MemberOf
            Return New GPMessageClass()
        End Function

        Public Overridable Function FindValue(ByVal text As String) As IGPValue Implements IGPDomain.FindValue
            Return Nothing
        End Function

        Protected Shared Function Refuse(ByVal text As String) As IGPMessage
            Return New GPMessageClass With {.Type = esriGPMessageType.esriGPMessageTypeError, .ErrorCode = 1, .Description = text}
        End Function
    End Class

    Partial Public Interface IGPFieldDomain
        ReadOnly Property FieldTypes As List(Of esriFieldType)
        Sub AddType(ByVal fieldType As esriFieldType)
    End Interface

    Partial Public Class GPFieldDomain
        Inherits GPDomainBase
        Implements IGPFieldDomain

        ''' <summary>
        ''' These field types are only stored. GPFieldDomain keeps the base MemberOf, which accepts
        ''' every value, so a field of any type passes in this stub, unlike the library's field
        ''' domain, which refuses a field whose type is not listed.
        ''' </summary>
        Public ReadOnly Property FieldTypes As New List(Of esriFieldType) Implements IGPFieldDomain.FieldTypes

        Public Sub AddType(ByVal fieldType As esriFieldType) Implements IGPFieldDomain.AddType
            FieldTypes.Add(fieldType)
        End Sub
    End Class

    Partial Public Interface IGPFeatureClassDomain
        ReadOnly Property GeometryTypes As List(Of esriGeometryType)
        ReadOnly Property FeatureTypes As List(Of esriFeatureType)
        Sub AddType(ByVal geometryType As esriGeometryType)
        Sub AddFeatureType(ByVal featureType As esriFeatureType)
    End Interface

    Partial Public Class GPFeatureClassDomain
        Inherits GPDomainBase
        Implements IGPFeatureClassDomain

        ''' <summary>
        ''' Geometry and feature types are only stored. MemberOf is not overridden, so a feature
        ''' class of any geometry passes in this stub, unlike the library's feature class domain,
        ''' which refuses one whose geometry type is not listed.
        ''' </summary>
        Public ReadOnly Property GeometryTypes As New List(Of esriGeometryType) Implements IGPFeatureClassDomain.GeometryTypes
        Public ReadOnly Property FeatureTypes As New List(Of esriFeatureType) Implements IGPFeatureClassDomain.FeatureTypes

        Public Sub AddType(ByVal geometryType As esriGeometryType) Implements IGPFeatureClassDomain.AddType
            GeometryTypes.Add(geometryType)
        End Sub

        Public Sub AddFeatureType(ByVal featureType As esriFeatureType) Implements IGPFeatureClassDomain.AddFeatureType
            FeatureTypes.Add(featureType)
        End Sub
    End Class

    Partial Public Interface IGPFileDomain
        ReadOnly Property FileTypes As List(Of String)
        Sub AddType(ByVal fileType As String)
    End Interface

    ''' <summary>Allowed file extensions; a value is a member when its text ends with one.</summary>
    Partial Public Class GPFileDomain
        Inherits GPDomainBase
        Implements IGPFileDomain

        Public ReadOnly Property FileTypes As New List(Of String) Implements IGPFileDomain.FileTypes

        Public Sub AddType(ByVal fileType As String) Implements IGPFileDomain.AddType
            FileTypes.Add(fileType)
        End Sub

        Public Overrides Function MemberOf(ByVal value As IGPValue) As IGPMessage
            Dim ext As String = IO.Path.GetExtension(value.GetAsText()).TrimStart("."c)
            If FileTypes.Count = 0 OrElse FileTypes.Any(Function(t) t = "*" OrElse String.Equals(t, ext, StringComparison.OrdinalIgnoreCase)) Then Return New GPMessageClass()
            Return Refuse("The file type is not one of: " & String.Join(", ", FileTypes))
        End Function
    End Class

    Partial Public Class GPFileDomainClass
        Inherits GPFileDomain
    End Class

    Partial Public Interface IGPWorkspaceDomain
        ReadOnly Property WorkspaceTypes As List(Of esriWorkspaceType)
        Sub AddType(ByVal workspaceType As esriWorkspaceType)
    End Interface

    Partial Public Class GPWorkspaceDomain
        Inherits GPDomainBase
        Implements IGPWorkspaceDomain

        ''' <summary>
        ''' Workspace types are only stored. MemberOf is not overridden, so any workspace passes in
        ''' this stub, unlike the library's workspace domain, which refuses a workspace whose type
        ''' is not listed.
        ''' </summary>
        Public ReadOnly Property WorkspaceTypes As New List(Of esriWorkspaceType) Implements IGPWorkspaceDomain.WorkspaceTypes

        Public Sub AddType(ByVal workspaceType As esriWorkspaceType) Implements IGPWorkspaceDomain.AddType
            WorkspaceTypes.Add(workspaceType)
        End Sub
    End Class

    Partial Public Class GPWorkspaceDomainClass
        Inherits GPWorkspaceDomain
    End Class

    Partial Public Interface IGPCodedValueDomain
        ReadOnly Property CodeCount As Integer
        ReadOnly Property Value(ByVal index As Integer) As IGPValue
        ReadOnly Property Name(ByVal index As Integer) As String
        Sub AddCode(ByVal value As IGPValue, ByVal name As String)
        Sub AddStringCode(ByVal value As String, ByVal name As String)
        Sub Empty()
    End Interface

    ''' <summary>A list of allowed values, each with a name; a value is a member when its text or
    ''' name is listed.</summary>
    Partial Public Class GPCodedValueDomainClass
        Inherits GPDomainBase
        Implements IGPCodedValueDomain

        Private ReadOnly m_values As New List(Of IGPValue)
        Private ReadOnly m_names As New List(Of String)

        Public ReadOnly Property CodeCount As Integer Implements IGPCodedValueDomain.CodeCount
            Get
                Return m_values.Count
            End Get
        End Property

        Public ReadOnly Property Value(ByVal index As Integer) As IGPValue Implements IGPCodedValueDomain.Value
            Get
                Return m_values(index)
            End Get
        End Property

        Public ReadOnly Property Name(ByVal index As Integer) As String Implements IGPCodedValueDomain.Name
            Get
                Return m_names(index)
            End Get
        End Property

        Public Sub AddCode(ByVal value As IGPValue, ByVal name As String) Implements IGPCodedValueDomain.AddCode
            m_values.Add(value)
            m_names.Add(name)
        End Sub

        Public Sub AddStringCode(ByVal value As String, ByVal name As String) Implements IGPCodedValueDomain.AddStringCode
            AddCode(New GPStringClass() With {.Value = value}, name)
        End Sub

        Public Sub Empty() Implements IGPCodedValueDomain.Empty
            m_values.Clear()
            m_names.Clear()
        End Sub

        Public Overrides Function FindValue(ByVal text As String) As IGPValue
            For i As Integer = 0 To m_values.Count - 1
                If String.Equals(m_values(i).GetAsText(), text, StringComparison.OrdinalIgnoreCase) OrElse String.Equals(m_names(i), text, StringComparison.OrdinalIgnoreCase) Then Return m_values(i)
            Next
            Return Nothing
        End Function

        Public Overrides Function MemberOf(ByVal value As IGPValue) As IGPMessage
            If TypeOf value Is IGPMultiValue Then
                Dim mv As IGPMultiValue = CType(value, IGPMultiValue)
                For i As Integer = 0 To mv.Count - 1
                    Dim m As IGPMessage = MemberOf(mv.Value(i))
                    If m.IsError() Then Return m
                Next
                Return New GPMessageClass()
            End If
            If value.IsEmpty() OrElse FindValue(value.GetAsText()) IsNot Nothing Then Return New GPMessageClass()
            Return Refuse("The value " & value.GetAsText() & " is not one of: " & String.Join(", ", m_names))
        End Function
    End Class

    Partial Public Interface IGPNumericDomain
        Property LowLimit As Object
        Property HighLimit As Object
        Property LowLimitInclusive As Boolean
        Property HighLimitInclusive As Boolean
        Property AllowEmpty As Boolean
    End Interface

    ''' <summary>A numeric range; a value is a member when it lies within the limits that are set.</summary>
    Partial Public Class GPNumericDomainClass
        Inherits GPDomainBase
        Implements IGPNumericDomain

        Public Property LowLimit As Object Implements IGPNumericDomain.LowLimit
        Public Property HighLimit As Object Implements IGPNumericDomain.HighLimit
        Public Property LowLimitInclusive As Boolean = True Implements IGPNumericDomain.LowLimitInclusive
        Public Property HighLimitInclusive As Boolean = True Implements IGPNumericDomain.HighLimitInclusive
        Public Property AllowEmpty As Boolean Implements IGPNumericDomain.AllowEmpty

        Public Overrides Function MemberOf(ByVal value As IGPValue) As IGPMessage
            If value.IsEmpty() Then Return If(AllowEmpty, New GPMessageClass(), Refuse("A value is required."))
            Dim d As Double
            If Not Double.TryParse(value.GetAsText(), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, d) Then Return Refuse("Not a number: " & value.GetAsText())
            If LowLimit IsNot Nothing AndAlso (d < Convert.ToDouble(LowLimit) OrElse (Not LowLimitInclusive AndAlso d = Convert.ToDouble(LowLimit))) Then Return Refuse("The value " & value.GetAsText() & " is below the range.")
            If HighLimit IsNot Nothing AndAlso (d > Convert.ToDouble(HighLimit) OrElse (Not HighLimitInclusive AndAlso d = Convert.ToDouble(HighLimit))) Then Return Refuse("The value " & value.GetAsText() & " is above the range.")
            Return New GPMessageClass()
        End Function
    End Class

    Partial Public Interface IGPChoiceList
        ReadOnly Property Count As Integer
        ReadOnly Property Choice(ByVal index As Integer) As String
    End Interface

End Namespace
