' Stand-in for the host's geoprocessing data types and values (ESRI.ArcGIS.Geoprocessing): each
' value holds its text and the data type that made it; a data type creates values from text.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase

Namespace ESRI.ArcGIS.Geoprocessing

    ''' <summary>What every value does: hold its text, give its data type, clone itself.</summary>
    Partial Public MustInherit Class GPValueBase
        Implements IGPValue, IClone, IDETable, IDEGeoDataset

        Protected m_text As String = ""
        Private m_fields As IFields

        ''' <summary>The schema the value describes: the fields a tool set to describe its
        ''' output, else a copy of its dataset's fields.</summary>
        Public Property Fields As IFields Implements IDETable.Fields
            Get
                If m_fields IsNot Nothing Then Return m_fields
                Dim c As IClass = TryCast(GPData.OpenByText(GetAsText()), IClass)
                Return If(c Is Nothing OrElse c.Fields Is Nothing, New FieldsClass(), CType(CType(c.Fields, IClone).Clone(), IFields))
            End Get
            Set(ByVal value As IFields)
                m_fields = value
            End Set
        End Property

        Public Property Extent As ESRI.ArcGIS.Geometry.IEnvelope Implements IDEGeoDataset.Extent
        Public Property SpatialReference As ESRI.ArcGIS.Geometry.ISpatialReference Implements IDEGeoDataset.SpatialReference

        Protected MustOverride Function NewDataType() As IGPDataType

        Public ReadOnly Property DataType As IGPDataType Implements IGPValue.DataType
            Get
                Return NewDataType()
            End Get
        End Property

        Public Overridable Function GetAsText() As String Implements IGPValue.GetAsText
            Return m_text
        End Function

        Public Overridable Function SetAsText(ByVal text As String) As IGPMessage Implements IGPValue.SetAsText
            m_text = If(text, "")
            m_fields = Nothing
            ' Any text is accepted here and a blank message is returned. The ArcObjects values
            ' check the text against their type, and SetAsText can give back an error message, for
            ' instance for text that is not a number in a long value.
            Return New GPMessageClass()
        End Function

        Public Overridable Function IsEmpty() As Boolean Implements IGPValue.IsEmpty
            Return String.IsNullOrEmpty(GetAsText())
        End Function

        Public Overridable Sub Empty() Implements IGPValue.Empty
            SetAsText("")
        End Sub

        Public Overridable Function Clone() As IClone Implements IClone.Clone
            Dim c As GPValueBase = CType(MemberwiseClone(), GPValueBase)
            If m_fields IsNot Nothing Then c.m_fields = CType(CType(m_fields, IClone).Clone(), IFields)
            Return c
        End Function

        Public Overrides Function ToString() As String
            Return GetAsText()
        End Function
    End Class

    ''' <summary>What every data type does: give its names and create its values from text.</summary>
    Partial Public MustInherit Class GPDataTypeBase
        Implements IGPDataType

        Private ReadOnly m_name As String
        Private ReadOnly m_displayName As String

        Protected Sub New(ByVal name As String, ByVal displayName As String)
            m_name = name
            m_displayName = displayName
        End Sub

        Protected MustOverride Function NewValue() As IGPValue

        Public ReadOnly Property Name As String Implements IGPDataType.Name
            Get
                Return m_name
            End Get
        End Property

        Public ReadOnly Property DisplayName As String Implements IGPDataType.DisplayName
            Get
                Return m_displayName
            End Get
        End Property

        Public Overridable ReadOnly Property ControlCLSID As UID Implements IGPDataType.ControlCLSID
            Get
                Return Nothing
            End Get
        End Property

        Public Function CreateValue(ByVal text As String) As IGPValue Implements IGPDataType.CreateValue
            Dim v As IGPValue = NewValue()
            If text IsNot Nothing Then v.SetAsText(text)
            Return v
        End Function
    End Class

    ' ---- scalar values ----

    Partial Public Interface IGPString
        Property Value As String
    End Interface

    Partial Public Class GPString
        Inherits GPValueBase
        Implements IGPString

        Protected Overrides Function NewDataType() As IGPDataType
            Return New GPStringTypeClass()
        End Function

        Public Property Value As String Implements IGPString.Value
            Get
                Return m_text
            End Get
            Set(ByVal v As String)
                m_text = If(v, "")
            End Set
        End Property
    End Class

    Partial Public Class GPStringClass
        Inherits GPString
    End Class

    Partial Public Class GPStringType
        Inherits GPDataTypeBase
        Public Sub New()
            MyBase.New("GPString", "String")
        End Sub
        Protected Overrides Function NewValue() As IGPValue
            Return New GPStringClass()
        End Function
    End Class

    Partial Public Class GPStringTypeClass
        Inherits GPStringType
    End Class

    Partial Public Interface IGPLong
        Property Value As Integer
    End Interface

    Partial Public Class GPLong
        Inherits GPValueBase
        Implements IGPLong

        Protected Overrides Function NewDataType() As IGPDataType
            Return New GPLongTypeClass()
        End Function

        Public Property Value As Integer Implements IGPLong.Value
            Get
                Dim i As Integer
                Integer.TryParse(m_text, i)
                Return i
            End Get
            Set(ByVal v As Integer)
                m_text = v.ToString(Globalization.CultureInfo.InvariantCulture)
            End Set
        End Property
    End Class

    Partial Public Class GPLongType
        Inherits GPDataTypeBase
        Public Sub New()
            MyBase.New("GPLong", "Long")
        End Sub
        Protected Overrides Function NewValue() As IGPValue
            Return New GPLongClass()
        End Function
    End Class

    Partial Public Interface IGPDouble
        Property Value As Double
    End Interface

    Partial Public Class GPDoubleClass
        Inherits GPValueBase
        Implements IGPDouble

        Protected Overrides Function NewDataType() As IGPDataType
            Return New GPDoubleTypeClass()
        End Function

        Public Property Value As Double Implements IGPDouble.Value
            Get
                Dim d As Double
                Double.TryParse(m_text, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, d)
                Return d
            End Get
            Set(ByVal v As Double)
                m_text = v.ToString("R", Globalization.CultureInfo.InvariantCulture)
            End Set
        End Property
    End Class

    Partial Public Class GPDoubleTypeClass
        Inherits GPDataTypeBase
        Public Sub New()
            MyBase.New("GPDouble", "Double")
        End Sub
        Protected Overrides Function NewValue() As IGPValue
            Return New GPDoubleClass()
        End Function
    End Class

    Partial Public Interface IGPBoolean
        Property Value As Boolean
    End Interface

    Partial Public Class GPBoolean
        Inherits GPValueBase
        Implements IGPBoolean

        Protected Overrides Function NewDataType() As IGPDataType
            Return New GPBooleanTypeClass()
        End Function

        Public Property Value As Boolean Implements IGPBoolean.Value
            Get
                Return String.Equals(m_text, "true", StringComparison.OrdinalIgnoreCase)
            End Get
            Set(ByVal v As Boolean)
                m_text = If(v, "true", "false")
            End Set
        End Property
    End Class

    Partial Public Class GPBooleanType
        Inherits GPDataTypeBase
        Public Sub New()
            MyBase.New("GPBoolean", "Boolean")
        End Sub
        Protected Overrides Function NewValue() As IGPValue
            Return New GPBooleanClass()
        End Function
    End Class

    Partial Public Interface IGPDate
        Property Value As Date
    End Interface

    Partial Public Class GPDateClass
        Inherits GPValueBase
        Implements IGPDate

        Protected Overrides Function NewDataType() As IGPDataType
            Return New GPDateTypeClass()
        End Function

        Public Property Value As Date Implements IGPDate.Value
            Get
                Dim d As Date
                Date.TryParse(m_text, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, d)
                Return d
            End Get
            Set(ByVal v As Date)
                m_text = v.ToString(Globalization.CultureInfo.InvariantCulture)
            End Set
        End Property
    End Class

    Partial Public Class GPDateTypeClass
        Inherits GPDataTypeBase
        Public Sub New()
            MyBase.New("GPDate", "Date")
        End Sub
        Protected Overrides Function NewValue() As IGPValue
            Return New GPDateClass()
        End Function
    End Class

    ' ---- layers and table views: the value is the catalog path or layer name as text ----

    Partial Public Class GPFeatureLayer
        Inherits GPValueBase
        Protected Overrides Function NewDataType() As IGPDataType
            Return New GPFeatureLayerTypeClass()
        End Function
    End Class

    Partial Public Class GPFeatureLayerType
        Inherits GPDataTypeBase
        Public Sub New()
            MyBase.New("GPFeatureLayer", "Feature Layer")
        End Sub
        Protected Overrides Function NewValue() As IGPValue
            Return New GPFeatureLayerClass()
        End Function
    End Class

    Partial Public Class GPTableView
        Inherits GPValueBase
        Protected Overrides Function NewDataType() As IGPDataType
            Return New GPTableViewTypeClass()
        End Function
    End Class

    Partial Public Class GPTableViewType
        Inherits GPDataTypeBase
        Public Sub New()
            MyBase.New("GPTableView", "Table View")
        End Sub
        Protected Overrides Function NewValue() As IGPValue
            Return New GPTableViewClass()
        End Function
    End Class

    Partial Public Class GPRasterLayerClass
        Inherits GPValueBase
        Protected Overrides Function NewDataType() As IGPDataType
            Return New GPRasterLayerTypeClass()
        End Function
    End Class

    Partial Public Class GPRasterLayerTypeClass
        Inherits GPDataTypeBase
        Public Sub New()
            MyBase.New("GPRasterLayer", "Raster Layer")
        End Sub
        Protected Overrides Function NewValue() As IGPValue
            Return New GPRasterLayerClass()
        End Function
    End Class

    Partial Public Class GPRasterCatalogLayerClass
        Inherits GPValueBase
        Protected Overrides Function NewDataType() As IGPDataType
            Return New GPRasterCatalogLayerTypeClass()
        End Function
    End Class

    Partial Public Class GPRasterCatalogLayerTypeClass
        Inherits GPDataTypeBase
        Public Sub New()
            MyBase.New("GPRasterCatalogLayer", "Raster Catalog Layer")
        End Sub
        Protected Overrides Function NewValue() As IGPValue
            Return New GPRasterCatalogLayerClass()
        End Function
    End Class

    Partial Public Class GPTinLayerClass
        Inherits GPValueBase
        Protected Overrides Function NewDataType() As IGPDataType
            Return New GPTinLayerTypeClass()
        End Function
    End Class

    Partial Public Class GPTinLayerTypeClass
        Inherits GPDataTypeBase
        Public Sub New()
            MyBase.New("GPTinLayer", "TIN Layer")
        End Sub
        Protected Overrides Function NewValue() As IGPValue
            Return New GPTinLayerClass()
        End Function
    End Class

    ' ---- multi-values and value tables ----

    Partial Public Interface IGPMultiValueType
        Property MemberDataType As IGPDataType
    End Interface

    Partial Public Interface IGPMultiValue
        Property MemberDataType As IGPDataType
        ReadOnly Property Count As Integer
        ReadOnly Property Value(ByVal index As Integer) As IGPValue
        Sub AddValue(ByVal value As IGPValue)
        Sub Clear()
    End Interface

    ''' <summary>A list of values of one member type; as text they are joined by semicolons.</summary>
    Partial Public Class GPMultiValueClass
        Inherits GPValueBase
        Implements IGPMultiValue

        Private m_values As New List(Of IGPValue)

        Protected Overrides Function NewDataType() As IGPDataType
            Return New GPMultiValueTypeClass() With {.MemberDataType = MemberDataType}
        End Function

        Public Property MemberDataType As IGPDataType Implements IGPMultiValue.MemberDataType

        Public ReadOnly Property Count As Integer Implements IGPMultiValue.Count
            Get
                Return m_values.Count
            End Get
        End Property

        Public ReadOnly Property Value(ByVal index As Integer) As IGPValue Implements IGPMultiValue.Value
            Get
                Return m_values(index)
            End Get
        End Property

        Public Sub AddValue(ByVal value As IGPValue) Implements IGPMultiValue.AddValue
            m_values.Add(value)
        End Sub

        Public Sub Clear() Implements IGPMultiValue.Clear
            m_values.Clear()
        End Sub

        Public Overrides Function GetAsText() As String
            Return String.Join(";", m_values.Select(Function(v) v.GetAsText()))
        End Function

        Public Overrides Function SetAsText(ByVal text As String) As IGPMessage
            m_values.Clear()
            For Each part As String In If(text, "").Split(";"c)
                If part.Trim() = "" Then Continue For
                Dim v As IGPValue = If(MemberDataType Is Nothing, New GPStringClass(), MemberDataType.CreateValue(Nothing))
                v.SetAsText(part.Trim().Trim("'"c))
                m_values.Add(v)
            Next
            Return New GPMessageClass()
        End Function

        Public Overrides Function Clone() As IClone
            Dim c As GPMultiValueClass = CType(MyBase.Clone(), GPMultiValueClass)
            c.m_values = New List(Of IGPValue)(m_values)
            Return c
        End Function
    End Class

    Partial Public Class GPMultiValueTypeClass
        Inherits GPDataTypeBase
        Implements IGPMultiValueType

        Public Sub New()
            MyBase.New("GPMultiValue", "Multiple Value")
        End Sub

        Public Property MemberDataType As IGPDataType Implements IGPMultiValueType.MemberDataType

        Protected Overrides Function NewValue() As IGPValue
            Return New GPMultiValueClass() With {.MemberDataType = MemberDataType}
        End Function
    End Class

    Partial Public Interface IGPValueTableType
        Inherits IGPDataType
        ReadOnly Property Count As Integer
        ReadOnly Property DataType(ByVal index As Integer) As IGPDataType
        Sub AddDataType(ByVal dataType As IGPDataType, ByVal displayName As String, ByVal width As Integer, ByVal domain As IGPDomain)
    End Interface

    Partial Public Interface IGPValueTable
        Inherits IGPValue
        Sub AddDataType(ByVal dataType As IGPDataType)
    End Interface

    ''' <summary>A table of values: columns of data types, rows of values; as text a row's
    ''' values are joined by spaces and the rows by semicolons.</summary>
    Partial Public Class GPValueTable
        Inherits GPValueBase
        Implements IGPValueTable

        Private ReadOnly m_types As New List(Of IGPDataType)
        Private m_rows As New List(Of IArray)

        Protected Overrides Function NewDataType() As IGPDataType
            Dim t As New GPValueTableTypeClass()
            For Each dt As IGPDataType In m_types
                t.AddDataType(dt, dt.DisplayName, 100, Nothing)
            Next
            Return t
        End Function

        Public Sub AddDataType(ByVal dataType As IGPDataType) Implements IGPValueTable.AddDataType
            m_types.Add(dataType)
        End Sub

        Public Overrides Function GetAsText() As String
            Return String.Join(";", m_rows.Select(Function(r) String.Join(" ", Enumerable.Range(0, r.Count).Select(Function(i) CType(r.Element(i), IGPValue).GetAsText()))))
        End Function

        Public Overrides Function SetAsText(ByVal text As String) As IGPMessage
            m_rows.Clear()
            For Each line As String In If(text, "").Split(";"c)
                If line.Trim() = "" Then Continue For
                ' Values are separated by blanks; a value holding blanks stands in single quotes.
                Dim parts As String() = System.Text.RegularExpressions.Regex.Matches(line, "'[^']*'|\S+").Cast(Of System.Text.RegularExpressions.Match)().Select(Function(m) m.Value.Trim("'"c)).ToArray()
                Dim rec As New ArrayClass()
                For i As Integer = 0 To Math.Max(m_types.Count, 1) - 1
                    Dim v As IGPValue = If(i < m_types.Count, m_types(i).CreateValue(Nothing), New GPStringClass())
                    v.SetAsText(If(i < parts.Length, parts(i), ""))
                    rec.Add(v)
                Next
                m_rows.Add(rec)
            Next
            Return New GPMessageClass()
        End Function

        Public Overrides Function Clone() As IClone
            Dim c As GPValueTable = CType(MyBase.Clone(), GPValueTable)
            c.m_rows = New List(Of IArray)(m_rows)
            Return c
        End Function
    End Class

    Partial Public Class GPValueTableClass
        Inherits GPValueTable
    End Class

    Partial Public Class GPValueTableType
        Inherits GPDataTypeBase
        Implements IGPValueTableType

        Private ReadOnly m_types As New List(Of IGPDataType)

        Public Sub New()
            MyBase.New("GPValueTable", "Value Table")
        End Sub

        Public ReadOnly Property Count As Integer Implements IGPValueTableType.Count
            Get
                Return m_types.Count
            End Get
        End Property

        Public ReadOnly Property DataType(ByVal index As Integer) As IGPDataType Implements IGPValueTableType.DataType
            Get
                Return m_types(index)
            End Get
        End Property

        ''' <summary>
        ''' Only the data type is kept in this stub, so the display name, width and domain passed in
        ''' are dropped. The ArcObjects value table type keeps them for each column it adds.
        ''' </summary>
        Public Sub AddDataType(ByVal dataType As IGPDataType, ByVal displayName As String, ByVal width As Integer, ByVal domain As IGPDomain) Implements IGPValueTableType.AddDataType
            m_types.Add(dataType)
        End Sub

        Protected Overrides Function NewValue() As IGPValue
            Dim v As New GPValueTableClass()
            For Each t As IGPDataType In m_types
                v.AddDataType(t)
            Next
            Return v
        End Function
    End Class

    Partial Public Class GPValueTableTypeClass
        Inherits GPValueTableType
    End Class

End Namespace
