' Stand-in for the host's geodatabase contracts (ESRI.ArcGIS.Geodatabase) as the groundwater part
' calls them besides the common members: factory class IDs, edit state and the distinct values
' of data statistics; statistics results.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry

Namespace ESRI.ArcGIS.Geodatabase

    Partial Public Interface IWorkspaceFactory
        Function GetClassID() As UID
    End Interface

    Partial Public Interface IWorkspaceEdit
        Sub HasEdits(ByRef pHasEdits As Boolean)
    End Interface

    Partial Public Interface IFeatureDatasetName
    End Interface

    Partial Public Interface IDataStatistics
        ReadOnly Property UniqueValues As IEnumerator
        ReadOnly Property UniqueValueCount As Integer
    End Interface

    ''' <summary>The field's values over the rows of the cursor (read once), and their distinct
    ''' values in ascending order.</summary>
    Partial Public Class DataStatistics
        Private m_values As List(Of Object)

        Private Function Values() As List(Of Object)
            If m_values Is Nothing Then
                m_values = New List(Of Object)
                Dim row As IRow = m_cursor.NextRow()
                Dim index As Integer = -1
                While row IsNot Nothing
                    If index < 0 Then index = row.Fields.FindField(Field)
                    Dim v As Object = row.Value(index)
                    If v IsNot Nothing AndAlso Not TypeOf v Is DBNull Then m_values.Add(v)
                    row = m_cursor.NextRow()
                End While
            End If
            Return m_values
        End Function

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
    Partial Public Class StatisticsResultsClass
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

        Public ReadOnly Property Sum As Double Implements IStatisticsResults.Sum
            Get
                Return m_values.Sum()
            End Get
        End Property
    End Class

End Namespace

Namespace ESRI.ArcGIS.Geodatabase
    Partial Public Interface ITin
    End Interface
End Namespace
