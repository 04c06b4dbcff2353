' Stand-in for the host's attribute domains (ESRI.ArcGIS.Geodatabase): coded value and range
' domains of a workspace, as the stand-in's .tab files declare them.
Namespace ESRI.ArcGIS.Geodatabase

    ''' <summary>A list of codes, each with its description.</summary>
    Partial Public Class CodedValueDomain
        Implements ICodedValueDomain

        Friend ReadOnly Codes As New List(Of KeyValuePair(Of Object, String))

        Public Property Name As String = "" Implements IDomain.Name
        Public Property Description As String = "" Implements IDomain.Description
        Public Property FieldType As esriFieldType = esriFieldType.esriFieldTypeInteger Implements IDomain.FieldType

        Public ReadOnly Property Type As esriDomainType Implements IDomain.Type
            Get
                Return esriDomainType.esriDTCodedValue
            End Get
        End Property

        Public ReadOnly Property CodeCount As Integer Implements ICodedValueDomain.CodeCount
            Get
                Return Codes.Count
            End Get
        End Property

        Public ReadOnly Property CodeName(ByVal index As Integer) As String Implements ICodedValueDomain.Name
            Get
                Return Codes(index).Value
            End Get
        End Property

        Public ReadOnly Property Value(ByVal index As Integer) As Object Implements ICodedValueDomain.Value
            Get
                Return Codes(index).Key
            End Get
        End Property

        Public Sub AddCode(ByVal value As Object, ByVal name As String) Implements ICodedValueDomain.AddCode
            Codes.Add(New KeyValuePair(Of Object, String)(value, name))
        End Sub
    End Class

    Partial Public Class CodedValueDomainClass
        Inherits CodedValueDomain
    End Class

    ''' <summary>A minimum and a maximum.</summary>
    Partial Public Class RangeDomain
        Implements IRangeDomain

        Public Property Name As String = "" Implements IDomain.Name
        Public Property Description As String = "" Implements IDomain.Description
        Public Property FieldType As esriFieldType = esriFieldType.esriFieldTypeDouble Implements IDomain.FieldType
        Public Property MinValue As Object Implements IRangeDomain.MinValue
        Public Property MaxValue As Object Implements IRangeDomain.MaxValue

        Public ReadOnly Property Type As esriDomainType Implements IDomain.Type
            Get
                Return esriDomainType.esriDTRange
            End Get
        End Property
    End Class

    Partial Public Class RangeDomainClass
        Inherits RangeDomain
    End Class

    ''' <summary>Walks a list of domains.</summary>
    Friend Class DomainList
        Implements IEnumDomain

        Private ReadOnly m_items As List(Of IDomain)
        Private m_pos As Integer

        Public Sub New(ByVal items As IEnumerable(Of IDomain))
            m_items = items.ToList()
        End Sub

        Public Function [Next]() As IDomain Implements IEnumDomain.Next
            If m_pos >= m_items.Count Then Return Nothing
            m_pos += 1
            Return m_items(m_pos - 1)
        End Function

        Public Sub Reset() Implements IEnumDomain.Reset
            m_pos = 0
        End Sub
    End Class

    ''' <summary>Walks the subtypes of a class: code and name.</summary>
    Friend Class SubtypeList
        Implements IEnumSubtype

        Private ReadOnly m_items As List(Of KeyValuePair(Of Integer, String))
        Private m_pos As Integer

        Public Sub New(ByVal items As IEnumerable(Of KeyValuePair(Of Integer, String)))
            m_items = items.ToList()
        End Sub

        Public Function [Next](<Runtime.InteropServices.Out> ByRef subtypeCode As Integer) As String Implements IEnumSubtype.Next
            If m_pos >= m_items.Count Then subtypeCode = 0 : Return Nothing
            m_pos += 1
            subtypeCode = m_items(m_pos - 1).Key
            Return m_items(m_pos - 1).Value
        End Function

        Public Sub Reset() Implements IEnumSubtype.Reset
            m_pos = 0
        End Sub
    End Class

    ''' <summary>The shape of a feature class's geometry field.</summary>
    Partial Public Class GeometryDef
        Implements IGeometryDef

        ''' <summary>
        ''' The library's GeometryDef exposes these as read-only and fills them through
        ''' IGeometryDefEdit; here they are set directly on the class.
        ''' </summary>
        Public Property GeometryType As ESRI.ArcGIS.Geometry.esriGeometryType Implements IGeometryDef.GeometryType
        Public Property SpatialReference As ESRI.ArcGIS.Geometry.ISpatialReference Implements IGeometryDef.SpatialReference
        Public Property HasZ As Boolean Implements IGeometryDef.HasZ
        Public Property HasM As Boolean Implements IGeometryDef.HasM
    End Class

    Partial Public Class GeometryDefClass
        Inherits GeometryDef
    End Class

End Namespace
