' Stand-in for the host's ESRI.ArcGIS.Geodatabase members that the drainage parts call beside
' those of the other parts: subtypes' default code, table sort, data statistics, relationship
' classes and join enumerations, raster pixel types.
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem

Namespace ESRI.ArcGIS.Geodatabase

    Partial Public Interface IWorkspaceDomains2
    End Interface

    Partial Public Interface IRelationshipClass
    End Interface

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

    Partial Public Interface ISubtypes
        ReadOnly Property DefaultSubtypeCode As Integer
    End Interface

    Partial Public Interface ITableSort
        Property Fields As String
        Property Ascending(ByVal Field As String) As Boolean
        Property QueryFilter As IQueryFilter
        Property Table As ITable
        ReadOnly Property Rows As ICursor
        Sub Sort(ByVal TrackCancel As ITrackCancel)
    End Interface

    Partial Public Interface IDataStatistics
        WriteOnly Property Cursor As ICursor
        Property Field As String
        Property SimpleStats As Boolean
        ReadOnly Property Statistics As IStatisticsResults
    End Interface

    Partial Public Interface IMemoryRelationshipClassFactory
        Function Open(ByVal Name As String, ByVal OriginClass As IObjectClass, ByVal OriginPrimaryKey As String, ByVal DestinationClass As IObjectClass, ByVal OriginForeignKey As String, ByVal ForwardPathLabel As String, ByVal BackwardPathLabel As String, ByVal Cardinality As esriRelCardinality) As IRelationshipClass
    End Interface

    ''' <summary>Sorts the rows of a table that pass the query filter on the listed fields
    ''' (comma separated), each ascending unless set otherwise.</summary>
    Partial Public Class TableSort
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

        ''' <summary>
        ''' TrackCancel is ignored here, so this stub's sort always runs to the end. In ArcObjects a
        ''' cancel tracker can stop the sort.
        ''' </summary>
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
                Return New RowListCursor(Table.Fields, m_rows)
            End Get
        End Property

        ''' <summary>A read-only cursor over the sorted rows.</summary>
        Private Class RowListCursor
            Implements ICursor

            Private ReadOnly m_rows As IEnumerator(Of IRow)
            Private ReadOnly m_fields As IFields

            Public Sub New(ByVal fields As IFields, ByVal rows As List(Of IRow))
                m_fields = fields
                m_rows = If(rows, New List(Of IRow)).GetEnumerator()
            End Sub

            Public ReadOnly Property Fields As IFields Implements ICursor.Fields
                Get
                    Return m_fields
                End Get
            End Property

            Public Function FindField(ByVal name As String) As Integer Implements ICursor.FindField
                Return m_fields.FindField(name)
            End Function

            Public Function NextRow() As IRow Implements ICursor.NextRow
                If m_rows.MoveNext() Then Return m_rows.Current
                Return Nothing
            End Function

            Public Sub UpdateRow(ByVal row As IRow) Implements ICursor.UpdateRow
                Throw New NotSupportedException("The rows of a table sort are read only.")
            End Sub

            Public Function InsertRow(ByVal buffer As IRowBuffer) As Object Implements ICursor.InsertRow
                Throw New NotSupportedException("The rows of a table sort are read only.")
            End Function

            Public Sub Flush() Implements ICursor.Flush
            End Sub
        End Class
    End Class

    Partial Public Class TableSortClass
        Inherits TableSort
    End Class

    ''' <summary>Statistics of a numeric field over the rows of a cursor.</summary>
    Partial Public Class DataStatistics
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
                If Values().Count = 0 Then Throw New InvalidOperationException("No values of field " & Field)
                Return New StatisticsResultsClass(Values().Select(Function(v) CDbl(v)).ToList())
            End Get
        End Property
    End Class

    Partial Public Class DataStatisticsClass
        Inherits DataStatistics
    End Class

    Partial Public Class MemoryRelationshipClassFactory
        Implements IMemoryRelationshipClassFactory

        Public Function Open(ByVal Name As String, ByVal OriginClass As IObjectClass, ByVal OriginPrimaryKey As String, ByVal DestinationClass As IObjectClass, ByVal OriginForeignKey As String, ByVal ForwardPathLabel As String, ByVal BackwardPathLabel As String, ByVal Cardinality As esriRelCardinality) As IRelationshipClass Implements IMemoryRelationshipClassFactory.Open
            ' This stub always throws. The ArcObjects factory returns an in-memory relationship
            ' class that joins the origin and destination classes on the given keys.
            Throw New NotImplementedException()
        End Function
    End Class

End Namespace
