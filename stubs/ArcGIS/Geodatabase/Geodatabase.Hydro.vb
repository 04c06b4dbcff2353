' Stand-in for the host's ESRI.ArcGIS.Geodatabase library: the contracts of workspaces,
' datasets, tables, rows, cursors, filters, selections, domains and subtypes, and the query
' filter, table sort and data statistics coclasses.
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem

Namespace ESRI.ArcGIS.Geodatabase

    Public Enum esriFieldType
        esriFieldTypeSmallInteger = 0
        esriFieldTypeInteger = 1
        esriFieldTypeSingle = 2
        esriFieldTypeDouble = 3
        esriFieldTypeString = 4
        esriFieldTypeDate = 5
        esriFieldTypeOID = 6
        esriFieldTypeGeometry = 7
        esriFieldTypeBlob = 8
        esriFieldTypeRaster = 9
        esriFieldTypeGUID = 10
        esriFieldTypeGlobalID = 11
    End Enum

    Public Enum esriFeatureType
        esriFTSimple = 1
        esriFTSimpleJunction = 7
        esriFTSimpleEdge = 8
        esriFTComplexJunction = 9
        esriFTComplexEdge = 10
        esriFTAnnotation = 11
    End Enum

    Public Enum esriDatasetType
        esriDTAny = 1
        esriDTFeatureDataset = 4
        esriDTFeatureClass = 5
        esriDTTable = 10
        esriDTRasterDataset = 12
    End Enum

    Public Enum esriSpatialRelEnum
        esriSpatialRelUndefined = 0
        esriSpatialRelIntersects = 1
        esriSpatialRelEnvelopeIntersects = 2
        esriSpatialRelTouches = 4
        esriSpatialRelOverlaps = 5
        esriSpatialRelCrosses = 6
        esriSpatialRelWithin = 7
        esriSpatialRelContains = 8
    End Enum

    Public Enum esriRelCardinality
        esriRelCardinalityOneToOne = 1
        esriRelCardinalityOneToMany = 2
        esriRelCardinalityManyToMany = 3
    End Enum

    Public Enum esriJoinType
        esriLeftOuterJoin = 0
        esriLeftInnerJoin = 1
    End Enum

    Public Enum rstPixelType
        PT_U1 = 0
        PT_U2 = 1
        PT_U4 = 2
        PT_UCHAR = 3
        PT_CHAR = 4
        PT_USHORT = 5
        PT_SHORT = 6
        PT_ULONG = 7
        PT_LONG = 8
        PT_FLOAT = 9
        PT_DOUBLE = 10
        PT_COMPLEX = 11
        PT_DCOMPLEX = 12
    End Enum

    Partial Public Interface IWorkspace
        ReadOnly Property PathName As String
    End Interface

    Partial Public Interface IDataset
        ReadOnly Property Name As String
        ReadOnly Property Workspace As IWorkspace
    End Interface

    Partial Public Interface IGeoDataset
        ReadOnly Property Extent As IEnvelope
        ReadOnly Property SpatialReference As ISpatialReference
    End Interface

    Partial Public Interface IDomain
        Property Name As String
    End Interface

    Partial Public Interface ICodedValueDomain
        Inherits IDomain
        ReadOnly Property CodeCount As Integer
        ReadOnly Property Name(ByVal index As Integer) As String
        ReadOnly Property Value(ByVal index As Integer) As Object
    End Interface

    Partial Public Interface IWorkspaceDomains2
    End Interface

    Partial Public Interface IField
        ReadOnly Property Name As String
        ReadOnly Property Type As esriFieldType
        ReadOnly Property Editable As Boolean
        ReadOnly Property Domain As IDomain
    End Interface

    Partial Public Interface IFields
        ReadOnly Property FieldCount As Integer
        ReadOnly Property Field(ByVal index As Integer) As IField
        Function FindField(ByVal name As String) As Integer
    End Interface

    Partial Public Interface IRowBuffer
        Property Value(ByVal index As Integer) As Object
        ReadOnly Property Fields As IFields
    End Interface

    Partial Public Interface IRow
        Inherits IRowBuffer
        ReadOnly Property OID As Integer
        Sub Store()
        Sub Delete()
    End Interface

    Partial Public Interface IObject
        Inherits IRow
    End Interface

    Partial Public Interface IFeature
        Inherits IObject
        Property Shape As IGeometry
        ReadOnly Property ShapeCopy As IGeometry
    End Interface

    Partial Public Interface ICursor
        Function NextRow() As IRow
    End Interface

    Partial Public Interface IFeatureCursor
        Function NextFeature() As IFeature
    End Interface

    Partial Public Interface IQueryFilter
        Property WhereClause As String
    End Interface

    Partial Public Interface ISelectionSet
        ReadOnly Property Count As Integer
        Sub Search(ByVal QueryFilter As IQueryFilter, ByVal Recycling As Boolean, ByRef Cursor As ICursor)
    End Interface

    Partial Public Interface IClass
        ReadOnly Property Fields As IFields
        ReadOnly Property OIDFieldName As String
        Function FindField(ByVal name As String) As Integer
    End Interface

    Partial Public Interface IObjectClass
        Inherits IClass
    End Interface

    Partial Public Interface IFeatureClass
        Inherits IObjectClass
        Function CreateFeature() As IFeature
        Function Search(ByVal filter As IQueryFilter, ByVal Recycling As Boolean) As IFeatureCursor
        Function FeatureCount(ByVal QueryFilter As IQueryFilter) As Integer
    End Interface

    Partial Public Interface ITable
        Inherits IClass
        Function CreateRow() As IRow
        Function Search(ByVal QueryFilter As IQueryFilter, ByVal Recycling As Boolean) As ICursor
        Sub DeleteSearchedRows(ByVal QueryFilter As IQueryFilter)
    End Interface

    Partial Public Interface IEnumSubtype
        Sub Reset()
        Function [Next](ByRef SubtypeCode As Integer) As String
    End Interface

    Partial Public Interface ISubtypes
        ReadOnly Property Subtypes As IEnumSubtype
        ReadOnly Property SubtypeFieldName As String
        ReadOnly Property DefaultSubtypeCode As Integer
        ReadOnly Property Domain(ByVal SubtypeCode As Integer, ByVal FieldName As String) As IDomain
    End Interface

    Partial Public Interface ITableSort
        Property Fields As String
        Property Ascending(ByVal Field As String) As Boolean
        Property QueryFilter As IQueryFilter
        Property Table As ITable
        ReadOnly Property Rows As ICursor
        Sub Sort(ByVal TrackCancel As ITrackCancel)
    End Interface

    Partial Public Interface IStatisticsResults
        ReadOnly Property Minimum As Double
        ReadOnly Property Maximum As Double
    End Interface

    Partial Public Interface IDataStatistics
        WriteOnly Property Cursor As ICursor
        Property Field As String
        Property SimpleStats As Boolean
        ReadOnly Property Statistics As IStatisticsResults
    End Interface

    Partial Public Interface IRaster
    End Interface

    Partial Public Interface IRasterDataset
    End Interface

    Partial Public Interface IRelationshipClass
    End Interface

    Partial Public Interface IMemoryRelationshipClassFactory
        Function Open(ByVal Name As String, ByVal OriginClass As IObjectClass, ByVal OriginPrimaryKey As String, ByVal DestinationClass As IObjectClass, ByVal OriginForeignKey As String, ByVal ForwardPathLabel As String, ByVal BackwardPathLabel As String, ByVal Cardinality As esriRelCardinality) As IRelationshipClass
    End Interface

    ''' <summary>A query filter holds its where clause and sub fields.</summary>
    Partial Public Class QueryFilterClass
        Implements IQueryFilter

        Public Property WhereClause As String = "" Implements IQueryFilter.WhereClause
    End Class

    Partial Public Class QueryFilter
        Inherits QueryFilterClass
    End Class

    ''' <summary>Sorts the rows of a table that pass the query filter on the listed fields
    ''' (comma separated), each ascending unless set otherwise.</summary>
    Partial Public Class TableSortClass
        Implements ITableSort

        Private ReadOnly m_ascending As New Dictionary(Of String, Boolean)(StringComparer.OrdinalIgnoreCase)
        Private m_rows As List(Of IRow)

        Public Property Fields As String = "" Implements ITableSort.Fields
        Public Property QueryFilter As IQueryFilter Implements ITableSort.QueryFilter
        Public Property Table As ITable Implements ITableSort.Table

        Public Property Ascending(ByVal Field As String) As Boolean Implements ITableSort.Ascending
            Get
                Dim a As Boolean = True
                If m_ascending.TryGetValue(Field, a) Then Return a
                Return True
            End Get
            Set(ByVal value As Boolean)
                m_ascending(Field) = value
            End Set
        End Property

        Public Sub Sort(ByVal TrackCancel As ITrackCancel) Implements ITableSort.Sort
            Dim rows As New List(Of IRow)
            Dim cur As ICursor = Table.Search(QueryFilter, False)
            Dim r As IRow = cur.NextRow()
            While r IsNot Nothing
                rows.Add(r)
                r = cur.NextRow()
            End While
            Dim names() As String = Fields.Split(","c).Select(Function(s) s.Trim()).Where(Function(s) s <> "").ToArray()
            rows.Sort(Function(a, b)
                          For Each n As String In names
                              Dim c As Integer = CompareValues(a.Value(a.Fields.FindField(n)), b.Value(b.Fields.FindField(n)))
                              If c <> 0 Then Return If(Ascending(n), c, -c)
                          Next
                          Return 0
                      End Function)
            m_rows = rows
        End Sub

        Private Shared Function CompareValues(ByVal a As Object, ByVal b As Object) As Integer
            Dim aNull As Boolean = a Is Nothing OrElse IsDBNull(a), bNull As Boolean = b Is Nothing OrElse IsDBNull(b)
            If aNull OrElse bNull Then Return If(aNull, 0, 1) - If(bNull, 0, 1)
            If IsNumeric(a) AndAlso IsNumeric(b) Then Return CDbl(a).CompareTo(CDbl(b))
            Return String.Compare(CStr(a), CStr(b), StringComparison.Ordinal)
        End Function

        Public ReadOnly Property Rows As ICursor Implements ITableSort.Rows
            Get
                Return New RowListCursor(m_rows)
            End Get
        End Property

        Private Class RowListCursor
            Implements ICursor

            Private ReadOnly m_rows As IEnumerator(Of IRow)

            Public Sub New(ByVal rows As List(Of IRow))
                m_rows = If(rows, New List(Of IRow)).GetEnumerator()
            End Sub

            Public Function NextRow() As IRow Implements ICursor.NextRow
                If m_rows.MoveNext() Then Return m_rows.Current
                Return Nothing
            End Function
        End Class
    End Class

    Partial Public Class TableSort
        Inherits TableSortClass
    End Class

    ''' <summary>Minimum and maximum of a numeric field over the rows of a cursor.</summary>
    Partial Public Class DataStatisticsClass
        Implements IDataStatistics

        Private m_cursor As ICursor

        Public WriteOnly Property Cursor As ICursor Implements IDataStatistics.Cursor
            Set(ByVal value As ICursor)
                m_cursor = value
            End Set
        End Property

        Public Property Field As String Implements IDataStatistics.Field
        Public Property SimpleStats As Boolean = True Implements IDataStatistics.SimpleStats

        Public ReadOnly Property Statistics As IStatisticsResults Implements IDataStatistics.Statistics
            Get
                Dim res As New StatisticsResults()
                Dim first As Boolean = True
                Dim r As IRow = m_cursor.NextRow()
                While r IsNot Nothing
                    Dim v As Object = r.Value(r.Fields.FindField(Field))
                    If v IsNot Nothing AndAlso Not IsDBNull(v) Then
                        Dim d As Double = CDbl(v)
                        If first OrElse d < res.Min Then res.Min = d
                        If first OrElse d > res.Max Then res.Max = d
                        first = False
                    End If
                    r = m_cursor.NextRow()
                End While
                If first Then Throw New InvalidOperationException("No values of field " & Field)
                Return res
            End Get
        End Property

        Private Class StatisticsResults
            Implements IStatisticsResults
            Public Min As Double, Max As Double
            Public ReadOnly Property Minimum As Double Implements IStatisticsResults.Minimum
                Get
                    Return Min
                End Get
            End Property
            Public ReadOnly Property Maximum As Double Implements IStatisticsResults.Maximum
                Get
                    Return Max
                End Get
            End Property
        End Class
    End Class

    Partial Public Class DataStatistics
        Inherits DataStatisticsClass
    End Class

    Partial Public Class MemoryRelationshipClassFactoryClass
        Implements IMemoryRelationshipClassFactory

        Public Function Open(ByVal Name As String, ByVal OriginClass As IObjectClass, ByVal OriginPrimaryKey As String, ByVal DestinationClass As IObjectClass, ByVal OriginForeignKey As String, ByVal ForwardPathLabel As String, ByVal BackwardPathLabel As String, ByVal Cardinality As esriRelCardinality) As IRelationshipClass Implements IMemoryRelationshipClassFactory.Open
            Throw New NotImplementedException()
        End Function
    End Class

    Partial Public Class MemoryRelationshipClassFactory
        Inherits MemoryRelationshipClassFactoryClass
    End Class

End Namespace
