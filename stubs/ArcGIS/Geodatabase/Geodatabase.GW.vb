' Stand-in for the host's geodatabase contracts (ESRI.ArcGIS.Geodatabase) as the groundwater part
' calls them: workspaces, datasets, tables, rows, cursors, filters, selections, statistics,
' sorting and subtypes.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry

Namespace ESRI.ArcGIS.Geodatabase

    Partial Public Interface IWorkspaceFactory
        Function GetClassID() As UID
    End Interface

    Partial Public Interface IWorkspace
        ReadOnly Property PathName As String
        ReadOnly Property WorkspaceFactory As IWorkspaceFactory
    End Interface

    Partial Public Interface IFeatureWorkspace
        Function OpenTable(ByVal Name As String) As ITable
    End Interface

    Partial Public Interface IWorkspaceEdit
        Function IsBeingEdited() As Boolean
        Sub StartEditing(ByVal withUndoRedo As Boolean)
        Sub StartEditOperation()
        Sub StopEditOperation()
        Sub HasEdits(ByRef pHasEdits As Boolean)
        Sub StopEditing(ByVal saveEdits As Boolean)
    End Interface

    Partial Public Interface IDataset
        ReadOnly Property Name As String
        ReadOnly Property FullName As IName
        ReadOnly Property Workspace As IWorkspace
    End Interface

    Partial Public Interface IGeoDataset
        ReadOnly Property SpatialReference As ISpatialReference
        ReadOnly Property Extent As IEnvelope
    End Interface

    Partial Public Interface IDatasetName
        Property Name As String
        Property WorkspaceName As IWorkspaceName
    End Interface

    Partial Public Interface IWorkspaceName
        Property PathName As String
    End Interface

    Partial Public Interface IFeatureClassName
        Property FeatureDatasetName As IDatasetName
    End Interface

    Partial Public Interface IFeatureDatasetName
    End Interface

    Partial Public Interface IClass
        ReadOnly Property Fields As IFields
        ReadOnly Property OIDFieldName As String
        ReadOnly Property HasOID As Boolean
        Function FindField(ByVal Name As String) As Integer
        Sub AddField(ByVal Field As IField)
    End Interface

    Partial Public Interface ITable
        Inherits IClass
        Function CreateRow() As IRow
        Function CreateRowBuffer() As IRowBuffer
        Function Insert(ByVal useBuffering As Boolean) As ICursor
        Function Search(ByVal QueryFilter As IQueryFilter, ByVal Recycling As Boolean) As ICursor
        Function RowCount(ByVal QueryFilter As IQueryFilter) As Integer
        Sub DeleteSearchedRows(ByVal QueryFilter As IQueryFilter)
    End Interface

    Partial Public Interface IObjectClass
        Inherits IClass
    End Interface

    Partial Public Interface IFeatureClass
        Inherits IObjectClass
        ReadOnly Property ShapeType As esriGeometryType
        ReadOnly Property ShapeFieldName As String
        Function CreateFeatureBuffer() As IFeatureBuffer
        Function Insert(ByVal useBuffering As Boolean) As IFeatureCursor
        Function Search(ByVal filter As IQueryFilter, ByVal Recycling As Boolean) As IFeatureCursor
    End Interface

    Partial Public Interface IRowBuffer
        ReadOnly Property Fields As IFields
        Property Value(ByVal Index As Integer) As Object
    End Interface

    Partial Public Interface IRow
        Inherits IRowBuffer
        ReadOnly Property HasOID As Boolean
        ReadOnly Property OID As Integer
        ReadOnly Property Table As ITable
        Sub Store()
        Sub Delete()
    End Interface

    Partial Public Interface IObject
        Inherits IRow
    End Interface

    Partial Public Interface IFeature
        Inherits IObject
        Property Shape As IGeometry
    End Interface

    Partial Public Interface IFeatureBuffer
        Inherits IRowBuffer
        Property Shape As IGeometry
    End Interface

    Partial Public Interface ICursor
        Function NextRow() As IRow
        Function InsertRow(ByVal buffer As IRowBuffer) As Object
        Function FindField(ByVal Name As String) As Integer
        Sub Flush()
    End Interface

    Partial Public Interface IFeatureCursor
        Function NextFeature() As IFeature
        Function InsertFeature(ByVal buffer As IFeatureBuffer) As Object
        Function FindField(ByVal Name As String) As Integer
        Sub Flush()
    End Interface

    Partial Public Interface IQueryFilter
        Property WhereClause As String
        Property SubFields As String
    End Interface

    ''' <summary>A query filter: its where clause and subfields as plain state.</summary>
    Partial Public Class QueryFilterClass
        Implements IQueryFilter
        Public Property WhereClause As String = "" Implements IQueryFilter.WhereClause
        Public Property SubFields As String = "*" Implements IQueryFilter.SubFields
    End Class

    Partial Public Interface ISelectionSet
        ReadOnly Property Count As Integer
        Sub Search(ByVal QueryFilter As IQueryFilter, ByVal Recycling As Boolean, <Runtime.InteropServices.Out> ByRef Cursor As ICursor)
    End Interface

    Partial Public Interface ISubtypes
        ReadOnly Property HasSubtype As Boolean
        ReadOnly Property Subtypes As IEnumSubtype
    End Interface

    Partial Public Interface IEnumSubtype
        Function [Next](<Runtime.InteropServices.Out> ByRef SubtypeCode As Integer) As String
        Sub Reset()
    End Interface

    Partial Public Interface IDataStatistics
        Property Field As String
        Property Cursor As ICursor
        ReadOnly Property Statistics As IStatisticsResults
        ReadOnly Property UniqueValues As IEnumerator
        ReadOnly Property UniqueValueCount As Integer
    End Interface

    ''' <summary>Statistics of one field over the rows of a cursor: count, extremes, mean,
    ''' standard deviation, sum and the distinct values in ascending order.</summary>
    Partial Public Class DataStatisticsClass
        Implements IDataStatistics

        Public Property Field As String = "" Implements IDataStatistics.Field
        Public Property Cursor As ICursor Implements IDataStatistics.Cursor
        Private m_values As List(Of Object)

        Private Function Values() As List(Of Object)
            If m_values Is Nothing Then
                m_values = New List(Of Object)
                Dim row As IRow = Cursor.NextRow()
                Dim index As Integer = -1
                While row IsNot Nothing
                    If index < 0 Then index = row.Fields.FindField(Field)
                    Dim v As Object = row.Value(index)
                    If v IsNot Nothing AndAlso Not TypeOf v Is DBNull Then m_values.Add(v)
                    row = Cursor.NextRow()
                End While
            End If
            Return m_values
        End Function

        Public ReadOnly Property Statistics As IStatisticsResults Implements IDataStatistics.Statistics
            Get
                Return New StatisticsResultsClass(Values().Select(Function(v) Convert.ToDouble(v)).ToList())
            End Get
        End Property

        Public ReadOnly Property UniqueValues As IEnumerator Implements IDataStatistics.UniqueValues
            Get
                Return Values().Distinct().OrderBy(Function(v) v).ToList().GetEnumerator()
            End Get
        End Property

        Public ReadOnly Property UniqueValueCount As Integer Implements IDataStatistics.UniqueValueCount
            Get
                Return Values().Distinct().Count()
            End Get
        End Property
    End Class

    ''' <summary>The results of DataStatistics over a list of numbers.</summary>
    Public Class StatisticsResultsClass
        Implements IStatisticsResults

        Private ReadOnly m_values As List(Of Double)

        Public Sub New(ByVal values As List(Of Double))
            m_values = values
        End Sub

        Public ReadOnly Property Count As Integer Implements IStatisticsResults.Count
            Get
                Return m_values.Count
            End Get
        End Property

        Public ReadOnly Property Maximum As Double Implements IStatisticsResults.Maximum
            Get
                Return If(m_values.Count = 0, 0, m_values.Max())
            End Get
        End Property

        Public ReadOnly Property Minimum As Double Implements IStatisticsResults.Minimum
            Get
                Return If(m_values.Count = 0, 0, m_values.Min())
            End Get
        End Property

        Public ReadOnly Property Mean As Double Implements IStatisticsResults.Mean
            Get
                Return If(m_values.Count = 0, 0, m_values.Average())
            End Get
        End Property

        Public ReadOnly Property StandardDeviation As Double Implements IStatisticsResults.StandardDeviation
            Get
                If m_values.Count = 0 Then Return 0
                Dim m As Double = Mean
                Return Math.Sqrt(m_values.Sum(Function(v) (v - m) * (v - m)) / m_values.Count)
            End Get
        End Property

        Public ReadOnly Property Sum As Double Implements IStatisticsResults.Sum
            Get
                Return m_values.Sum()
            End Get
        End Property
    End Class

    Partial Public Interface ITableSort
        Property Table As ITable
        Property Fields As String
        Property QueryFilter As IQueryFilter
        ReadOnly Property Rows As ICursor
        Sub Sort(ByVal trackCancel As ITrackCancel)
    End Interface

    Partial Public Class TableSortClass
        Implements ITableSort
        Public Property Table As ITable Implements ITableSort.Table
        Public Property Fields As String = "" Implements ITableSort.Fields
        Public Property QueryFilter As IQueryFilter Implements ITableSort.QueryFilter
        Public ReadOnly Property Rows As ICursor Implements ITableSort.Rows
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public Sub Sort(ByVal trackCancel As ITrackCancel) Implements ITableSort.Sort
            Throw New NotImplementedException()
        End Sub
    End Class

End Namespace

Namespace ESRI.ArcGIS.Geodatabase
    Partial Public Interface ITin
    End Interface
End Namespace
