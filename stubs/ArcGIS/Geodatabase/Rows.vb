' Stand-in for the host's rows, features, row buffers, cursors and selection sets
' (ESRI.ArcGIS.Geodatabase): a row object holds a copy of a stored row's values until Store.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.StandIn

Namespace ESRI.ArcGIS.Geodatabase

    ''' <summary>A row, or a row buffer (object ID -1): its values as the code sets them.</summary>
    Public Class StandInRow
        Implements IRow, IObject

        Friend ReadOnly Owner As StandInTable
        Friend ReadOnly Id As Integer
        Friend Values() As Object

        Friend Sub New(ByVal owner As StandInTable, ByVal oid As Integer, ByVal values() As Object, ByVal isNew As Boolean)
            Me.Owner = owner
            Id = oid
            Me.Values = values
        End Sub

        Private Sub EnsureWidth()
            If Values.Length < Owner.FieldList.FieldCount Then ReDim Preserve Values(Owner.FieldList.FieldCount - 1)
        End Sub

        ''' <summary>The value at the index: the object ID in the OID field, geometry as a shape,
        ''' DBNull for NULL.</summary>
        Public Property Value(ByVal index As Integer) As Object Implements IRowBuffer.Value
            Get
                EnsureWidth()
                Dim f As IField = Owner.FieldList.Field(index)
                If f.Type = esriFieldType.esriFieldTypeOID Then Return If(Id < 0, CObj(DBNull.Value), CObj(Id))
                If f.Type = esriFieldType.esriFieldTypeGeometry Then
                    Dim g As IGeometry = ShapeAt(index)
                    Return If(g Is Nothing, CObj(DBNull.Value), g)
                End If
                Dim v As Object = Values(index)
                Return If(v Is Nothing, DBNull.Value, v)
            End Get
            Set(ByVal value As Object)
                EnsureWidth()
                Dim f As IField = Owner.FieldList.Field(index)
                If f.Type = esriFieldType.esriFieldTypeOID Then Return
                If f.Type = esriFieldType.esriFieldTypeGeometry Then
                    Values(index) = If(value Is Nothing, DBNull.Value, value)
                Else
                    Values(index) = StandInTable.Coerce(f, value)
                End If
            End Set
        End Property

        ''' <summary>The shape held at the index (read from its text the first time).</summary>
        Friend Function ShapeAt(ByVal index As Integer) As IGeometry
            If index < 0 Then Return Nothing
            EnsureWidth()
            Dim v As Object = Values(index)
            If TypeOf v Is String Then
                Dim fc As StandInFeatureClass = TryCast(Owner, StandInFeatureClass)
                Dim g As IGeometry = GeometryText.FromWkt(CStr(v), If(fc Is Nothing, esriGeometryType.esriGeometryAny, fc.ShapeType))
                If g IsNot Nothing AndAlso fc IsNot Nothing AndAlso fc.SpatialReference IsNot Nothing Then g.SpatialReference = fc.SpatialReference
                Values(index) = If(g Is Nothing, CObj(DBNull.Value), g)
                Return g
            End If
            Return TryCast(v, IGeometry)
        End Function

        Public ReadOnly Property Fields As IFields Implements IRowBuffer.Fields
            Get
                Return Owner.FieldList
            End Get
        End Property

        Public ReadOnly Property OID As Integer Implements IRow.OID
            Get
                Return Id
            End Get
        End Property

        Public ReadOnly Property HasOID As Boolean Implements IRow.HasOID
            Get
                Return Owner.HasOID
            End Get
        End Property

        Public ReadOnly Property Table As ITable Implements IRow.Table
            Get
                Return Owner
            End Get
        End Property

        Public ReadOnly Property [Class] As IObjectClass Implements IObject.Class
            Get
                Return Owner
            End Get
        End Property

        ''' <summary>Writes the values to the table (a new row when it was created).</summary>
        Public Sub Store() Implements IRow.Store
            If Id < 0 Then Throw New InvalidOperationException("A row buffer is inserted through a cursor.")
            Owner.StoreValues(Id, Values, True, Me)
        End Sub

        Public Sub Delete() Implements IRow.Delete
            Owner.DeleteOID(Id)
        End Sub
    End Class

    ''' <summary>A feature or feature buffer: a row with a shape.</summary>
    Public Class StandInFeature
        Inherits StandInRow
        Implements IFeature, IFeatureBuffer

        Friend Sub New(ByVal owner As StandInFeatureClass, ByVal oid As Integer, ByVal values() As Object, ByVal isNew As Boolean)
            MyBase.New(owner, oid, values, isNew)
        End Sub

        Private ReadOnly Property ShapeIndex As Integer
            Get
                Return CType(Owner, StandInFeatureClass).ShapeIndex
            End Get
        End Property

        Public Property Shape As IGeometry Implements IFeature.Shape, IFeatureBuffer.Shape
            Get
                Return ShapeAt(ShapeIndex)
            End Get
            Set(ByVal value As IGeometry)
                Values(ShapeIndex) = If(value Is Nothing, CObj(DBNull.Value), value)
            End Set
        End Property

        ''' <summary>A copy of the shape (through its text).</summary>
        Public ReadOnly Property ShapeCopy As IGeometry Implements IFeature.ShapeCopy
            Get
                Dim g As IGeometry = Shape
                If g Is Nothing Then Return Nothing
                If TypeOf g Is IClone Then Return CType(CType(g, IClone).Clone(), IGeometry)
                Dim c As IGeometry = GeometryText.FromWkt(GeometryText.ToWkt(g))
                If c IsNot Nothing Then c.SpatialReference = g.SpatialReference
                Return c
            End Get
        End Property

        Public ReadOnly Property Extent As IEnvelope Implements IFeature.Extent
            Get
                Dim g As IGeometry = Shape
                Return If(g Is Nothing, New EnvelopeClass(), g.Envelope)
            End Get
        End Property
    End Class

    ''' <summary>A cursor over the object IDs found when it was opened (search or update), or an
    ''' insert cursor. Inserted rows go into the table at once; Flush writes the file.</summary>
    Public Class StandInCursor
        Implements ICursor, IFeatureCursor

        Private ReadOnly m_table As StandInTable
        Private ReadOnly m_oids As List(Of Integer)
        Private ReadOnly m_canWrite As Boolean
        Private m_pos As Integer

        Friend Sub New(ByVal table As StandInTable, ByVal oids As List(Of Integer), ByVal canWrite As Boolean)
            m_table = table
            m_oids = oids
            m_canWrite = canWrite
        End Sub

        Public ReadOnly Property Fields As IFields Implements ICursor.Fields, IFeatureCursor.Fields
            Get
                Return m_table.FieldList
            End Get
        End Property

        Public Function FindField(ByVal name As String) As Integer Implements ICursor.FindField, IFeatureCursor.FindField
            Return m_table.FindField(name)
        End Function

        Public Function NextRow() As IRow Implements ICursor.NextRow
            While m_pos < m_oids.Count
                Dim oid As Integer = m_oids(m_pos)
                m_pos += 1
                Dim r As StandInRow = m_table.GetRow(oid)
                If r IsNot Nothing Then
                    Return r
                End If
            End While
            Return Nothing
        End Function

        Public Function NextFeature() As IFeature Implements IFeatureCursor.NextFeature
            Return CType(NextRow(), IFeature)
        End Function

        Public Sub UpdateRow(ByVal row As IRow) Implements ICursor.UpdateRow
            If Not m_canWrite Then Throw New InvalidOperationException("A search cursor does not update rows.")
            Dim r As StandInRow = CType(row, StandInRow)
            m_table.StoreValues(r.Id, r.Values, True, r)
        End Sub

        Public Function InsertRow(ByVal buffer As IRowBuffer) As Object Implements ICursor.InsertRow
            Dim r As StandInRow = CType(buffer, StandInRow)
            Return m_table.InsertValues(r.Values)
        End Function

        Public Function InsertFeature(ByVal buffer As IFeatureBuffer) As Object Implements IFeatureCursor.InsertFeature
            Return InsertRow(buffer)
        End Function

        ''' <summary>Writes the table's file when rows changed (outside an edit session).</summary>
        Public Sub Flush() Implements ICursor.Flush, IFeatureCursor.Flush
            m_table.FlushChanges()
        End Sub
    End Class

    ''' <summary>A set of object IDs of one table, in the order they were added.</summary>
    Public Class StandInSelectionSet
        Implements ISelectionSet

        Private ReadOnly m_table As StandInTable
        Private ReadOnly m_ids As New List(Of Integer)
        Private ReadOnly m_seen As New HashSet(Of Integer)

        Friend Sub New(ByVal table As StandInTable)
            m_table = table
        End Sub

        Public ReadOnly Property Count As Integer Implements ISelectionSet.Count
            Get
                Return m_ids.Count
            End Get
        End Property

        Public ReadOnly Property Target As ITable Implements ISelectionSet.Target
            Get
                Return m_table
            End Get
        End Property

        Public Sub Add(ByVal OID As Integer) Implements ISelectionSet.Add
            If m_seen.Add(OID) Then m_ids.Add(OID)
        End Sub

        ''' <summary>
        ''' The Recycling argument is ignored here, while the host's recycling cursors reuse one row
        ''' object across NextRow calls.
        ''' </summary>
        Public Sub Search(ByVal queryFilter As IQueryFilter, ByVal Recycling As Boolean, <Runtime.InteropServices.Out> ByRef cursor As ICursor) Implements ISelectionSet.Search
            cursor = New StandInCursor(m_table, m_table.Matching(queryFilter, m_ids), False)
        End Sub

        ''' <summary>
        ''' The selType and selectionContainer arguments are ignored here, while the host uses them
        ''' to choose how and where the new selection is held. Only the filter and selOption reach
        ''' MakeSelection.
        ''' </summary>
        Public Function [Select](ByVal filter As IQueryFilter, ByVal selType As esriSelectionType, ByVal selOption As esriSelectionOption, ByVal selectionContainer As IWorkspace) As ISelectionSet Implements ISelectionSet.Select
            Return m_table.MakeSelection(m_table.Matching(filter, m_ids), selOption)
        End Function
    End Class

    ''' <summary>Walks a list of datasets.</summary>
    Friend Class DatasetList
        Implements IEnumDataset

        Private ReadOnly m_items As List(Of IDataset)
        Private m_pos As Integer

        Public Sub New(ByVal items As List(Of IDataset))
            m_items = items
        End Sub

        Public Function [Next]() As IDataset Implements IEnumDataset.Next
            If m_pos >= m_items.Count Then Return Nothing
            m_pos += 1
            Return m_items(m_pos - 1)
        End Function

        Public Sub Reset() Implements IEnumDataset.Reset
            m_pos = 0
        End Sub
    End Class

End Namespace
