' Stand-in for the host's tables and feature classes (ESRI.ArcGIS.Geodatabase): one table per
' .tab file, its rows held in memory for the whole run (loaded when first opened, written back
' at Flush, when an edit session stops with save and when the host ends), with rows, features,
' buffers, search / update / insert cursors and selection sets.
Imports System.Globalization
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.StandIn

Namespace ESRI.ArcGIS.Geodatabase

    ''' <summary>A table: its fields, its rows by object ID, the file it is kept in.</summary>
    Public Class StandInTable
        Implements ITable, IObjectClass, IDataset, ISubtypes

        Friend ReadOnly Owner As StandInWorkspace
        Friend ReadOnly FilePath As String
        Friend ReadOnly Dataset As StandInFeatureDataset
        Friend ReadOnly FieldList As New FieldsClass
        Friend Rows As New SortedDictionary(Of Integer, Object())
        Friend NextOID As Integer = 1
        ''' <summary>Changed since it was loaded or last written.</summary>
        Public Property Dirty As Boolean
        Friend AliasText As String = ""
        Friend SubtypeField As String = ""
        Friend DefaultSubtype As Integer
        Friend ReadOnly SubtypeNames As New List(Of KeyValuePair(Of Integer, String))
        ''' <summary>Domains of a field for one subtype: key "field|code".</summary>
        Friend ReadOnly SubtypeDomains As New Dictionary(Of String, IDomain)(StringComparer.OrdinalIgnoreCase)
        ''' <summary>Domains declared in the file that no field uses (kept when written back).</summary>
        Friend ReadOnly ExtraDomains As New List(Of IDomain)
        Friend Deleted As Boolean

        Friend Sub New(ByVal owner As StandInWorkspace, ByVal filePath As String, ByVal dataset As StandInFeatureDataset)
            Me.Owner = owner
            Me.FilePath = filePath
            Me.Dataset = dataset
        End Sub

        ' ---- IClass / IObjectClass ----

        Public ReadOnly Property Fields As IFields Implements IClass.Fields
            Get
                Return FieldList
            End Get
        End Property

        Public ReadOnly Property CLSID As UID Implements IClass.CLSID
            Get
                ' Gives a UID whose value is one of two fixed ProgID strings, chosen only by
                ' whether this is a feature class. ArcObjects instead reports the class's own
                ' registered CLSID, which can name a custom or extended object behavior.
                Return New UIDClass() With {.Value = If(TypeOf Me Is StandInFeatureClass, "esriGeodatabase.Feature", "esriGeodatabase.Object")}
            End Get
        End Property

        Public ReadOnly Property EXTCLSID As UID Implements IClass.EXTCLSID
            Get
                ' Always Nothing here, whatever the class is. ArcObjects returns Nothing only when
                ' the class has no class extension.
                Return Nothing
            End Get
        End Property

        Public ReadOnly Property OIDFieldName As String Implements IClass.OIDFieldName
            Get
                Dim i As Integer = OidIndex
                Return If(i < 0, "", FieldList.Field(i).Name)
            End Get
        End Property

        Public ReadOnly Property HasOID As Boolean Implements IClass.HasOID
            Get
                Return OidIndex >= 0
            End Get
        End Property

        Friend ReadOnly Property OidIndex As Integer
            Get
                For i As Integer = 0 To FieldList.FieldCount - 1
                    If FieldList.Field(i).Type = esriFieldType.esriFieldTypeOID Then Return i
                Next
                Return -1
            End Get
        End Property

        Public Function FindField(ByVal name As String) As Integer Implements IClass.FindField
            Dim i As Integer = FieldList.FindField(name)
            If i < 0 AndAlso name IsNot Nothing AndAlso name.Contains(".") Then i = FieldList.FindField(name.Substring(name.LastIndexOf("."c) + 1))
            Return i
        End Function

        ''' <summary>Adds the field at the end; every row gets its default value (or NULL).</summary>
        Public Sub AddField(ByVal field As IField) Implements IClass.AddField
            If FindField(field.Name) >= 0 Then Throw New Runtime.InteropServices.COMException("Field " & field.Name & " already exists.", &H80040655)
            If TypeOf field Is IClone Then field = CType(CType(field, IClone).Clone(), IField)
            If field.Domain IsNot Nothing Then Owner.RegisterDomain(field.Domain)
            FieldList.AddField(field)
            Dim def As Object = If(field.DefaultValue Is Nothing, DBNull.Value, Coerce(field, field.DefaultValue))
            For Each k As Integer In Rows.Keys.ToList()
                Dim v() As Object = Rows(k)
                ReDim Preserve v(FieldList.FieldCount - 1)
                v(v.Length - 1) = def
                Rows(k) = v
            Next
            Changed()
            SaveUnlessEditing()
        End Sub

        ''' <summary>Removes the field and its column from every row.</summary>
        Public Sub DeleteField(ByVal field As IField) Implements IClass.DeleteField
            Dim i As Integer = FindField(field.Name)
            If i < 0 Then Throw New Runtime.InteropServices.COMException("No field " & field.Name, &H80040653)
            FieldList.DeleteField(FieldList.Field(i))
            For Each k As Integer In Rows.Keys.ToList()
                Dim v As List(Of Object) = Rows(k).ToList()
                v.RemoveAt(i)
                Rows(k) = v.ToArray()
            Next
            Changed()
            SaveUnlessEditing()
        End Sub

        Public ReadOnly Property AliasName As String Implements IObjectClass.AliasName
            Get
                Return If(AliasText <> "", AliasText, Name)
            End Get
        End Property

        ' ---- IDataset ----

        Public ReadOnly Property Name As String Implements IDataset.Name
            Get
                Return IO.Path.GetFileNameWithoutExtension(FilePath)
            End Get
        End Property

        Public Overridable ReadOnly Property Type As esriDatasetType Implements IDataset.Type
            Get
                Return esriDatasetType.esriDTTable
            End Get
        End Property

        Public ReadOnly Property Workspace As IWorkspace Implements IDataset.Workspace
            Get
                Return Owner
            End Get
        End Property

        Public ReadOnly Property Subsets As IEnumDataset Implements IDataset.Subsets
            Get
                Return New DatasetList(New List(Of IDataset))
            End Get
        End Property

        Public Overridable ReadOnly Property FullName As IName Implements IDataset.FullName
            Get
                Return New TableNameClass() With {.Name = Name, .WorkspaceName = Owner.MakeName()}
            End Get
        End Property

        ''' <summary>Deletes the file; the table is gone for every opener.</summary>
        Public Sub Delete() Implements IDataset.Delete
            Owner.DropTable(Me)
        End Sub

        ' ---- ISubtypes ----

        Public ReadOnly Property HasSubtype As Boolean Implements ISubtypes.HasSubtype
            Get
                Return SubtypeField <> ""
            End Get
        End Property

        Public ReadOnly Property SubtypeFieldName As String Implements ISubtypes.SubtypeFieldName
            Get
                Return SubtypeField
            End Get
        End Property

        Public ReadOnly Property Subtypes As IEnumSubtype Implements ISubtypes.Subtypes
            Get
                Return New SubtypeList(SubtypeNames)
            End Get
        End Property

        Public ReadOnly Property DefaultSubtypeCode As Integer Implements ISubtypes.DefaultSubtypeCode
            Get
                Return DefaultSubtype
            End Get
        End Property

        ''' <summary>The field's domain for the subtype, else the field's own domain.</summary>
        Public ReadOnly Property Domain(ByVal subtypeCode As Integer, ByVal fieldName As String) As IDomain Implements ISubtypes.Domain
            Get
                Dim d As IDomain = Nothing
                If SubtypeDomains.TryGetValue(fieldName & "|" & subtypeCode, d) Then Return d
                Dim i As Integer = FindField(fieldName)
                Return If(i < 0, Nothing, FieldList.Field(i).Domain)
            End Get
        End Property

        ' ---- ITable ----

        Public Function CreateRow() As IRow Implements ITable.CreateRow
            Dim r As StandInRow = NewRowObject(NextOID, EmptyValues(), True)
            NextOID += 1
            Return r
        End Function

        Public Function CreateRowBuffer() As IRowBuffer Implements ITable.CreateRowBuffer
            Return NewRowObject(-1, EmptyValues(), True)
        End Function

        Public Function Search(ByVal filter As IQueryFilter, ByVal Recycling As Boolean) As ICursor Implements ITable.Search
            ' The Recycling argument is not passed on, so it has no effect. In ArcObjects, a
            ' recycling cursor reuses one row object for every fetch. The filter's SubFields are
            ' not used either: only the where clause and the spatial test choose the rows, and
            ' every field comes back.
            Return New StandInCursor(Me, Matching(filter, Nothing), False)
        End Function

        Public Function Update(ByVal filter As IQueryFilter, ByVal Recycling As Boolean) As ICursor Implements ITable.Update
            ' Recycling is not passed on here either. ArcObjects reuses a single row object per
            ' cursor when Recycling is True.
            Return New StandInCursor(Me, Matching(filter, Nothing), True)
        End Function

        Public Function Insert(ByVal useBuffering As Boolean) As ICursor Implements ITable.Insert
            ' The useBuffering argument has no effect in this stub. ArcObjects, when it is True,
            ' holds inserted rows in a buffer until the cursor is flushed.
            Return New StandInCursor(Me, New List(Of Integer), True)
        End Function

        Public Function RowCount(ByVal filter As IQueryFilter) As Integer Implements ITable.RowCount
            Return Matching(filter, Nothing).Count
        End Function

        Public Sub DeleteSearchedRows(ByVal filter As IQueryFilter) Implements ITable.DeleteSearchedRows
            For Each oid As Integer In Matching(filter, Nothing)
                DeleteOID(oid)
            Next
            FlushChanges()
        End Sub

        Public Function [Select](ByVal filter As IQueryFilter, ByVal selType As esriSelectionType, ByVal selOption As esriSelectionOption, ByVal selectionContainer As IWorkspace) As ISelectionSet Implements ITable.Select
            ' The selType and selectionContainer arguments are not used. Only selOption shapes the
            ' set. ArcObjects uses selType to choose how the selection is kept and
            ' selectionContainer as the workspace for it.
            Return MakeSelection(Matching(filter, Nothing), selOption)
        End Function

        Friend Function MakeSelection(ByVal oids As List(Of Integer), ByVal selOption As esriSelectionOption) As ISelectionSet
            Dim s As New StandInSelectionSet(Me)
            If selOption = esriSelectionOption.esriSelectionOptionEmpty Then Return s
            For Each oid As Integer In oids
                s.Add(oid)
                If selOption = esriSelectionOption.esriSelectionOptionOnlyOne Then Exit For
            Next
            Return s
        End Function

        ' ---- rows ----

        Friend Overridable Function NewRowObject(ByVal oid As Integer, ByVal values() As Object, ByVal isNew As Boolean) As StandInRow
            Return New StandInRow(Me, oid, values, isNew)
        End Function

        Friend Function EmptyValues() As Object()
            Dim v(FieldList.FieldCount - 1) As Object
            For i As Integer = 0 To v.Length - 1
                Dim f As IField = FieldList.Field(i)
                v(i) = If(f.DefaultValue Is Nothing OrElse f.Type = esriFieldType.esriFieldTypeOID, DBNull.Value, Coerce(f, f.DefaultValue))
            Next
            Return v
        End Function

        ''' <summary>A new row object holding a copy of the stored values of the object ID.</summary>
        Friend Function GetRow(ByVal oid As Integer) As StandInRow
            Dim v() As Object = Nothing
            If Not Rows.TryGetValue(oid, v) Then Return Nothing
            Return NewRowObject(oid, CType(v.Clone(), Object()), False)
        End Function

        ''' <summary>The object IDs of the rows that pass the filter (where clause, spatial
        ''' relation), in ORDER BY order where the clause has one, else by object ID.</summary>
        Friend Function Matching(ByVal filter As IQueryFilter, ByVal within As IEnumerable(Of Integer)) As List(Of Integer)
            Dim where As String = If(filter Is Nothing, "", filter.WhereClause)
            Dim clause As New WhereClause(where, AddressOf FindField)
            Dim spatial As Func(Of Integer, Object(), Boolean) = SpatialTest(TryCast(filter, ISpatialFilter))
            Dim result As New List(Of Integer)
            Dim oidIdx As Integer = OidIndex
            Dim keys As IEnumerable(Of Integer) = If(within, Rows.Keys)
            For Each oid As Integer In keys.ToList()
                Dim v() As Object = Nothing
                If Not Rows.TryGetValue(oid, v) Then Continue For
                Dim id As Integer = oid
                Dim values() As Object = v
                If clause.Matches(Function(i) If(i = oidIdx, CObj(id), values(i))) AndAlso (spatial Is Nothing OrElse spatial(id, values)) Then result.Add(oid)
            Next
            If clause.OrderBy.Count > 0 Then
                Dim order As New List(Of KeyValuePair(Of Integer, Boolean))
                For Each o As KeyValuePair(Of String, Boolean) In clause.OrderBy
                    Dim i As Integer = FindField(o.Key)
                    If i < 0 Then Throw WhereClause.Invalid("no field " & o.Key)
                    order.Add(New KeyValuePair(Of Integer, Boolean)(i, o.Value))
                Next
                Dim cmp As Comparison(Of Integer) =
                    Function(a, b)
                        For Each o As KeyValuePair(Of Integer, Boolean) In order
                            Dim x As Object = If(o.Key = oidIdx, CObj(a), Rows(a)(o.Key))
                            Dim y As Object = If(o.Key = oidIdx, CObj(b), Rows(b)(o.Key))
                            Dim xn As Boolean = x Is Nothing OrElse TypeOf x Is DBNull, yn As Boolean = y Is Nothing OrElse TypeOf y Is DBNull
                            Dim c As Integer
                            If xn OrElse yn Then c = If(xn, 0, 1) - If(yn, 0, 1) Else c = WhereClause.CompareValues(x, y)
                            If c <> 0 Then Return If(o.Value, c, -c)
                        Next
                        Return a.CompareTo(b)
                    End Function
                result.Sort(cmp)
            End If
            Return result
        End Function

        Friend Overridable Function SpatialTest(ByVal filter As ISpatialFilter) As Func(Of Integer, Object(), Boolean)
            Return Nothing
        End Function

        ''' <summary>Stores the values under the object ID (a new row when it is not there yet).</summary>
        Friend Sub StoreValues(ByVal oid As Integer, ByVal values() As Object, ByVal fire As Boolean, Optional ByVal source As StandInRow = Nothing)
            BeforeChange()
            Dim stored(FieldList.FieldCount - 1) As Object
            For i As Integer = 0 To stored.Length - 1
                Dim f As IField = FieldList.Field(i)
                If f.Type = esriFieldType.esriFieldTypeOID Then
                    stored(i) = oid
                ElseIf i < values.Length Then
                    stored(i) = ForStorage(f, values(i))
                Else
                    stored(i) = DBNull.Value
                End If
            Next
            Dim isNew As Boolean = Not Rows.ContainsKey(oid)
            For i As Integer = 0 To stored.Length - 1
                ' a new row's global ID is made for it
                If isNew AndAlso FieldList.Field(i).Type = esriFieldType.esriFieldTypeGlobalID AndAlso TypeOf stored(i) Is DBNull Then stored(i) = "{" & Guid.NewGuid().ToString().ToUpperInvariant() & "}"
            Next
            Rows(oid) = stored
            If oid >= NextOID Then NextOID = oid + 1
            Changed()
            If fire AndAlso isNew Then
                ' the editor's handlers may set values on the object: they are stored with it
                Dim hook As Action(Of IObject) = StandInData.ObjectCreated
                If hook IsNot Nothing Then
                    Dim obj As StandInRow = If(source, GetRow(oid))
                    hook(obj)
                    If Rows.ContainsKey(oid) Then StoreValues(oid, obj.Values, False)
                End If
            End If
        End Sub

        ''' <summary>Adds a row with the values under the next object ID.</summary>
        Friend Function InsertValues(ByVal values() As Object) As Integer
            Dim oid As Integer = NextOID
            NextOID += 1
            StoreValues(oid, values, True)
            Return oid
        End Function

        Friend Sub DeleteOID(ByVal oid As Integer)
            If Not Rows.ContainsKey(oid) Then Return
            BeforeChange()
            Rows.Remove(oid)
            Changed()
        End Sub

        Friend Sub BeforeChange()
            If Deleted Then Throw New Runtime.InteropServices.COMException("The table " & Name & " was deleted.", &H80040351)
            Owner.BeforeChange(Me)
        End Sub

        Friend Sub Changed()
            Dirty = True
        End Sub

        ''' <summary>Writes the table when it changed and no edit session holds its workspace.</summary>
        Friend Sub FlushChanges()
            If Dirty AndAlso Not Owner.IsBeingEdited() Then Save()
        End Sub

        Friend Sub SaveUnlessEditing()
            If Not Owner.IsBeingEdited() Then Save()
        End Sub

        ' ---- values ----

        ''' <summary>The value converted to the field's type; NULL for Nothing, DBNull, and empty
        ''' text in a field that is not text.</summary>
        Friend Shared Function Coerce(ByVal f As IField, ByVal value As Object) As Object
            If value Is Nothing OrElse TypeOf value Is DBNull Then Return DBNull.Value
            If TypeOf value Is String AndAlso CStr(value) = "" AndAlso f.Type <> esriFieldType.esriFieldTypeString Then Return DBNull.Value
            Dim inv As CultureInfo = CultureInfo.InvariantCulture
            If TypeOf value Is String AndAlso (f.Type = esriFieldType.esriFieldTypeOID OrElse f.Type = esriFieldType.esriFieldTypeInteger OrElse f.Type = esriFieldType.esriFieldTypeSmallInteger) Then
                value = Double.Parse(CStr(value), NumberStyles.Float, inv)
            End If
            Select Case f.Type
                Case esriFieldType.esriFieldTypeOID, esriFieldType.esriFieldTypeInteger
                    Return Convert.ToInt32(value, inv)
                Case esriFieldType.esriFieldTypeSmallInteger
                    Return Convert.ToInt16(value, inv)
                Case esriFieldType.esriFieldTypeDouble
                    Return Convert.ToDouble(value, inv)
                Case esriFieldType.esriFieldTypeSingle
                    Return Convert.ToSingle(value, inv)
                Case esriFieldType.esriFieldTypeString, esriFieldType.esriFieldTypeGUID, esriFieldType.esriFieldTypeGlobalID, esriFieldType.esriFieldTypeXML
                    If TypeOf value Is Date Then Return CDate(value).ToString("yyyy-MM-dd HH:mm:ss", inv)
                    Return Convert.ToString(value, inv)
                Case esriFieldType.esriFieldTypeDate
                    If TypeOf value Is String Then
                        Dim d As Date
                        If WhereClause.ParseDate(CStr(value), d) Then Return d
                    End If
                    Return Convert.ToDateTime(value, inv)
                Case Else
                    Return value
            End Select
        End Function

        ''' <summary>The value as the table keeps it: geometry as WKT text (a snapshot).</summary>
        Private Shared Function ForStorage(ByVal f As IField, ByVal value As Object) As Object
            If f.Type = esriFieldType.esriFieldTypeGeometry AndAlso TypeOf value Is IGeometry Then
                Dim g As IGeometry = CType(value, IGeometry)
                Dim hasZ As Boolean = f.GeometryDef IsNot Nothing AndAlso f.GeometryDef.HasZ
                ' the shape as the class keeps it: with Z (0 where it has none) exactly where the class has Z
                If TypeOf g Is IZAware AndAlso CType(g, IZAware).ZAware <> hasZ AndAlso TypeOf g Is IClone Then
                    g = CType(CType(g, IClone).Clone(), IGeometry)
                    CType(g, IZAware).ZAware = hasZ
                End If
                Dim wkt As String = GeometryText.ToWkt(g)
                Return If(String.IsNullOrEmpty(wkt), CObj(DBNull.Value), wkt)
            End If
            If f.Type = esriFieldType.esriFieldTypeBlob AndAlso TypeOf value Is MemoryBlobStreamClass Then
                Return New MemoryBlobStreamClass() With {.Bytes = CType(CType(value, MemoryBlobStreamClass).Bytes.Clone(), Byte())}
            End If
            Return Coerce(f, value)
        End Function

        ' ---- the .tab file ----

        Private Shared ReadOnly TypeNames As New Dictionary(Of String, esriFieldType)(StringComparer.OrdinalIgnoreCase) From {
            {"oid", esriFieldType.esriFieldTypeOID}, {"geometry", esriFieldType.esriFieldTypeGeometry},
            {"integer", esriFieldType.esriFieldTypeInteger}, {"smallinteger", esriFieldType.esriFieldTypeSmallInteger},
            {"double", esriFieldType.esriFieldTypeDouble}, {"single", esriFieldType.esriFieldTypeSingle},
            {"string", esriFieldType.esriFieldTypeString}, {"date", esriFieldType.esriFieldTypeDate},
            {"blob", esriFieldType.esriFieldTypeBlob}, {"guid", esriFieldType.esriFieldTypeGUID},
            {"globalid", esriFieldType.esriFieldTypeGlobalID}}

        Friend Shared Function ParseFieldType(ByVal text As String) As esriFieldType
            Dim t As esriFieldType
            If Not TypeNames.TryGetValue(text.Trim(), t) Then Throw New IO.InvalidDataException("Unknown field type " & text)
            Return t
        End Function

        Friend Shared Function FieldTypeName(ByVal t As esriFieldType) As String
            For Each kv As KeyValuePair(Of String, esriFieldType) In TypeNames
                If kv.Value = t Then Return kv.Key
            Next
            Return "string"
        End Function

        Private Shared ReadOnly ShapeNames As New Dictionary(Of String, esriGeometryType)(StringComparer.OrdinalIgnoreCase) From {
            {"point", esriGeometryType.esriGeometryPoint}, {"multipoint", esriGeometryType.esriGeometryMultipoint},
            {"polyline", esriGeometryType.esriGeometryPolyline}, {"polygon", esriGeometryType.esriGeometryPolygon},
            {"multipatch", esriGeometryType.esriGeometryMultiPatch}}

        Private Shared Function Unescape(ByVal s As String) As String
            If s.IndexOf("\"c) < 0 Then Return s
            Dim sb As New Text.StringBuilder
            Dim i As Integer = 0
            While i < s.Length
                If s(i) = "\"c AndAlso i + 1 < s.Length Then
                    Select Case s(i + 1)
                        Case "t"c : sb.Append(vbTab)
                        Case "n"c : sb.Append(vbLf)
                        Case "r"c : sb.Append(vbCr)
                        Case Else : sb.Append(s(i + 1))
                    End Select
                    i += 2
                Else
                    sb.Append(s(i))
                    i += 1
                End If
            End While
            Return sb.ToString()
        End Function

        Private Shared Function Escape(ByVal s As String) As String
            Return s.Replace("\", "\\").Replace(vbTab, "\t").Replace(vbCr, "\r").Replace(vbLf, "\n")
        End Function

        Friend Shared Function ParseValue(ByVal f As IField, ByVal cell As String) As Object
            If cell = "" Then Return DBNull.Value
            Dim inv As CultureInfo = CultureInfo.InvariantCulture
            Select Case f.Type
                Case esriFieldType.esriFieldTypeGeometry
                    Return cell
                Case esriFieldType.esriFieldTypeBlob
                    Return New MemoryBlobStreamClass() With {.Bytes = Convert.FromBase64String(cell)}
                Case esriFieldType.esriFieldTypeDate
                    Dim d As Date
                    If Not WhereClause.ParseDate(cell, d) Then Throw New IO.InvalidDataException("Bad date " & cell)
                    Return d
                Case esriFieldType.esriFieldTypeString, esriFieldType.esriFieldTypeGUID, esriFieldType.esriFieldTypeGlobalID
                    Return Unescape(cell)
                Case Else
                    Return Coerce(f, cell)
            End Select
        End Function

        Friend Shared Function FormatValue(ByVal v As Object) As String
            If v Is Nothing OrElse TypeOf v Is DBNull Then Return ""
            Dim inv As CultureInfo = CultureInfo.InvariantCulture
            If TypeOf v Is Date Then Return CDate(v).ToString("yyyy-MM-dd HH:mm:ss", inv)
            If TypeOf v Is Double Then Return CDbl(v).ToString("R", inv)
            If TypeOf v Is Single Then Return CSng(v).ToString("R", inv)
            If TypeOf v Is MemoryBlobStreamClass Then Return Convert.ToBase64String(CType(v, MemoryBlobStreamClass).Bytes)
            If TypeOf v Is IGeometry Then Return GeometryText.ToWkt(CType(v, IGeometry))
            If TypeOf v Is String Then Return Escape(CStr(v))
            Return Convert.ToString(v, inv)
        End Function

        Private Shared Function DomainLine(ByVal d As IDomain) As String
            Dim head As String = "!domain " & d.Name & " "
            If TypeOf d Is ICodedValueDomain Then
                Dim c As ICodedValueDomain = CType(d, ICodedValueDomain)
                Dim parts As New List(Of String)
                For i As Integer = 0 To c.CodeCount - 1
                    parts.Add(FormatValue(c.Value(i)) & "=" & c.Name(i))
                Next
                Return head & "coded " & FieldTypeName(d.FieldType) & " " & String.Join(";", parts)
            End If
            Dim r As IRangeDomain = CType(d, IRangeDomain)
            Return head & "range " & FieldTypeName(d.FieldType) & " " & FormatValue(r.MinValue) & " " & FormatValue(r.MaxValue)
        End Function

        ''' <summary>Reads a .tab file: a feature class where it says !features, else a table.</summary>
        Friend Shared Function Load(ByVal owner As StandInWorkspace, ByVal path As String, ByVal dataset As StandInFeatureDataset) As StandInTable
            Dim lines() As String = IO.File.ReadAllLines(path, Text.Encoding.UTF8)
            Dim t As StandInTable = Nothing
            Dim decl As New List(Of String)
            Dim li As Integer = 0
            ' declarations up to the header
            While li < lines.Length
                Dim l As String = lines(li).TrimEnd(ChrW(13))
                If l.StartsWith("#") OrElse l.Trim() = "" Then
                    li += 1
                ElseIf l.StartsWith("!") Then
                    decl.Add(l.Substring(1).Trim())
                    li += 1
                Else
                    Exit While
                End If
            End While
            Dim features As String = decl.FirstOrDefault(Function(d) d.StartsWith("features ", StringComparison.OrdinalIgnoreCase) OrElse d.Equals("features", StringComparison.OrdinalIgnoreCase))
            Dim geomDef As GeometryDefClass = Nothing
            If features IsNot Nothing Then
                Dim words() As String = features.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
                geomDef = New GeometryDefClass()
                If words.Length < 2 OrElse Not ShapeNames.ContainsKey(words(1)) Then Throw New IO.InvalidDataException(path & ": !features needs a shape type")
                geomDef.GeometryType = ShapeNames(words(1))
                geomDef.HasZ = words.Skip(2).Any(Function(w) w.Equals("Z", StringComparison.OrdinalIgnoreCase))
                geomDef.HasM = words.Skip(2).Any(Function(w) w.Equals("M", StringComparison.OrdinalIgnoreCase))
                geomDef.SpatialReference = MakeSpatialReference("", "")
                t = New StandInFeatureClass(owner, path, dataset)
            Else
                t = New StandInTable(owner, path, dataset)
            End If
            Dim fieldDomains As New List(Of String())
            For Each d As String In decl
                Dim sp As Integer = d.IndexOf(" "c)
                Dim key As String = If(sp < 0, d, d.Substring(0, sp)).ToLowerInvariant()
                Dim rest As String = If(sp < 0, "", d.Substring(sp + 1).Trim())
                Select Case key
                    Case "table", "features"
                    Case "alias"
                        t.AliasText = rest
                    Case "spatialreference"
                        Dim w() As String = rest.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
                        If geomDef IsNot Nothing AndAlso w.Length > 0 Then geomDef.SpatialReference = MakeSpatialReference(w(0), If(w.Length > 1, w(1), ""))
                    Case "domain"
                        Dim dom As IDomain = ParseDomain(rest)
                        t.ExtraDomains.Add(owner.RegisterDomain(dom))
                    Case "subtypes"
                        Dim w() As String = rest.Split(New Char() {" "c}, 3, StringSplitOptions.RemoveEmptyEntries)
                        t.SubtypeField = w(0)
                        Dim list As String = If(w.Length > 1, String.Join(" ", w.Skip(1)), "")
                        If w.Length > 1 AndAlso w(1).StartsWith("default=", StringComparison.OrdinalIgnoreCase) Then
                            t.DefaultSubtype = Integer.Parse(w(1).Substring(8), CultureInfo.InvariantCulture)
                            list = If(w.Length > 2, w(2), "")
                        End If
                        For Each item As String In list.Split(";"c)
                            Dim eq As Integer = item.IndexOf("="c)
                            If eq > 0 Then t.SubtypeNames.Add(New KeyValuePair(Of Integer, String)(Integer.Parse(item.Substring(0, eq).Trim(), CultureInfo.InvariantCulture), item.Substring(eq + 1)))
                        Next
                        If Not t.SubtypeNames.Any(Function(s) s.Key = t.DefaultSubtype) AndAlso t.SubtypeNames.Count > 0 AndAlso Not w(1).StartsWith("default=", StringComparison.OrdinalIgnoreCase) Then t.DefaultSubtype = t.SubtypeNames(0).Key
                    Case "fielddomain"
                        fieldDomains.Add(rest.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries))
                    Case Else
                        Throw New IO.InvalidDataException(path & ": unknown declaration !" & key)
                End Select
            Next
            ' header
            If li < lines.Length Then
                For Each cell As String In lines(li).TrimEnd(ChrW(13)).Split(ControlChars.Tab)
                    Dim f As New FieldClass()
                    Dim spec As String = cell
                    Dim eq As Integer = spec.IndexOf("="c)
                    If eq >= 0 Then f.AliasName = spec.Substring(eq + 1) : spec = spec.Substring(0, eq)
                    Dim colon As Integer = spec.LastIndexOf(":"c)
                    If colon < 0 Then Throw New IO.InvalidDataException(path & ": field " & spec & " has no type")
                    f.Name = spec.Substring(0, colon).Trim()
                    Dim typeText As String = spec.Substring(colon + 1).Trim()
                    Dim len As Integer = 0
                    Dim par As Integer = typeText.IndexOf("("c)
                    If par >= 0 Then
                        len = Integer.Parse(typeText.Substring(par + 1).TrimEnd(")"c), CultureInfo.InvariantCulture)
                        typeText = typeText.Substring(0, par)
                    End If
                    f.Type = ParseFieldType(typeText)
                    If f.Type = esriFieldType.esriFieldTypeString Then f.Length_2 = If(len > 0, len, 255)
                    If f.Type = esriFieldType.esriFieldTypeGeometry Then f.GeometryDef_2 = If(geomDef, New GeometryDefClass() With {.GeometryType = esriGeometryType.esriGeometryPoint})
                    t.FieldList.AddField(f)
                Next
                li += 1
            End If
            If geomDef IsNot Nothing AndAlso Not Enumerable.Range(0, t.FieldList.FieldCount).Any(Function(i) t.FieldList.Field(i).Type = esriFieldType.esriFieldTypeGeometry) Then
                Throw New IO.InvalidDataException(path & ": a feature class needs a geometry field")
            End If
            For Each fd() As String In fieldDomains
                Dim i As Integer = t.FindField(fd(0))
                Dim dom As IDomain = If(fd.Length > 1, owner.DomainNamed(fd(1)), Nothing)
                If i < 0 OrElse dom Is Nothing Then Throw New IO.InvalidDataException(path & ": bad !fielddomain " & String.Join(" ", fd))
                If fd.Length > 2 Then
                    t.SubtypeDomains(t.FieldList.Field(i).Name & "|" & Integer.Parse(fd(2), CultureInfo.InvariantCulture)) = dom
                Else
                    CType(t.FieldList.Field(i), IFieldEdit).Domain_2 = dom
                End If
                t.ExtraDomains.Remove(dom)
            Next
            ' rows
            Dim oidIdx As Integer = t.OidIndex
            For r As Integer = li To lines.Length - 1
                Dim l As String = lines(r).TrimEnd(ChrW(13))
                If l.StartsWith("#") OrElse (l = "" AndAlso t.FieldList.FieldCount > 1) Then Continue For
                Dim cells() As String = l.Split(ControlChars.Tab)
                Dim v(t.FieldList.FieldCount - 1) As Object
                For i As Integer = 0 To v.Length - 1
                    v(i) = If(i < cells.Length, ParseValue(t.FieldList.Field(i), cells(i)), DBNull.Value)
                Next
                Dim oid As Integer = If(oidIdx >= 0 AndAlso Not TypeOf v(oidIdx) Is DBNull, CInt(v(oidIdx)), t.NextOID)
                If oidIdx >= 0 Then v(oidIdx) = oid
                t.Rows(oid) = v
                If oid >= t.NextOID Then t.NextOID = oid + 1
            Next
            Return t
        End Function

        Private Shared Function ParseDomain(ByVal text As String) As IDomain
            ' <name> coded <type> <code>=<text>;...   or   <name> range <type> <min> <max>
            Dim w() As String = text.Split(New Char() {" "c}, 4, StringSplitOptions.RemoveEmptyEntries)
            If w.Length < 3 Then Throw New IO.InvalidDataException("Bad !domain " & text)
            Dim ft As esriFieldType = ParseFieldType(w(2))
            Dim probe As New FieldClass() With {.Type = ft}
            If w(1).Equals("coded", StringComparison.OrdinalIgnoreCase) Then
                Dim c As New CodedValueDomainClass() With {.Name = w(0), .FieldType = ft}
                If w.Length > 3 Then
                    For Each item As String In w(3).Split(";"c)
                        Dim eq As Integer = item.IndexOf("="c)
                        If eq > 0 Then c.AddCode(ParseValue(probe, item.Substring(0, eq).Trim()), item.Substring(eq + 1))
                    Next
                End If
                Return c
            End If
            Dim mm() As String = If(w.Length > 3, w(3), "").Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            If mm.Length < 2 Then Throw New IO.InvalidDataException("Bad !domain " & text)
            Return New RangeDomainClass() With {.Name = w(0), .FieldType = ft, .MinValue = ParseValue(probe, mm(0)), .MaxValue = ParseValue(probe, mm(1))}
        End Function

        Friend Overridable Sub WriteDeclarations(ByVal w As IO.TextWriter)
            w.WriteLine("!table")
        End Sub

        ''' <summary>Writes the table to its file.</summary>
        Public Sub Save()
            If Deleted Then Return
            Dim dir As String = IO.Path.GetDirectoryName(FilePath)
            If Not IO.Directory.Exists(dir) Then IO.Directory.CreateDirectory(dir)
            Using w As New IO.StreamWriter(FilePath, False, New Text.UTF8Encoding(False))
                w.NewLine = vbLf
                WriteDeclarations(w)
                If AliasText <> "" Then w.WriteLine("!alias " & AliasText)
                Dim domains As New List(Of IDomain)
                For i As Integer = 0 To FieldList.FieldCount - 1
                    If FieldList.Field(i).Domain IsNot Nothing Then domains.Add(FieldList.Field(i).Domain)
                Next
                domains.AddRange(SubtypeDomains.Values)
                domains.AddRange(ExtraDomains)
                For Each d As IDomain In domains.Distinct()
                    w.WriteLine(DomainLine(d))
                Next
                If SubtypeField <> "" Then
                    w.WriteLine("!subtypes " & SubtypeField & " default=" & DefaultSubtype.ToString(CultureInfo.InvariantCulture) & " " &
                                String.Join(";", SubtypeNames.Select(Function(s) s.Key.ToString(CultureInfo.InvariantCulture) & "=" & s.Value)))
                End If
                For i As Integer = 0 To FieldList.FieldCount - 1
                    If FieldList.Field(i).Domain IsNot Nothing Then w.WriteLine("!fielddomain " & FieldList.Field(i).Name & " " & FieldList.Field(i).Domain.Name)
                Next
                For Each kv As KeyValuePair(Of String, IDomain) In SubtypeDomains
                    Dim p() As String = kv.Key.Split("|"c)
                    w.WriteLine("!fielddomain " & p(0) & " " & kv.Value.Name & " " & p(1))
                Next
                Dim head As New List(Of String)
                For i As Integer = 0 To FieldList.FieldCount - 1
                    Dim f As IField = FieldList.Field(i)
                    Dim cell As String = f.Name & ":" & FieldTypeName(f.Type)
                    If f.Type = esriFieldType.esriFieldTypeString Then cell &= "(" & If(f.Length > 0, f.Length, 255).ToString(CultureInfo.InvariantCulture) & ")"
                    If f.AliasName <> f.Name AndAlso f.AliasName <> "" Then cell &= "=" & f.AliasName
                    head.Add(cell)
                Next
                w.WriteLine(String.Join(vbTab, head))
                For Each kv As KeyValuePair(Of Integer, Object()) In Rows
                    w.WriteLine(String.Join(vbTab, kv.Value.Select(Function(v) FormatValue(v))))
                Next
            End Using
            Dirty = False
        End Sub

        ''' <summary>The spatial reference a .tab file names (name and linear unit).</summary>
        Friend Shared Function MakeSpatialReference(ByVal name As String, ByVal unit As String) As ISpatialReference
            Return SpatialReferences.Create(name, If(unit = "", Nothing, unit))
        End Function

    End Class

    ''' <summary>A feature class: a table whose rows are features with a shape.</summary>
    Public Class StandInFeatureClass
        Inherits StandInTable
        Implements IFeatureClass, IGeoDataset

        Friend Sub New(ByVal owner As StandInWorkspace, ByVal filePath As String, ByVal dataset As StandInFeatureDataset)
            MyBase.New(owner, filePath, dataset)
        End Sub

        Friend ReadOnly Property ShapeIndex As Integer
            Get
                For i As Integer = 0 To FieldList.FieldCount - 1
                    If FieldList.Field(i).Type = esriFieldType.esriFieldTypeGeometry Then Return i
                Next
                Return -1
            End Get
        End Property

        Friend ReadOnly Property GeomDef As IGeometryDef
            Get
                Dim i As Integer = ShapeIndex
                Return If(i < 0, Nothing, FieldList.Field(i).GeometryDef)
            End Get
        End Property

        Public Overrides ReadOnly Property Type As esriDatasetType
            Get
                Return esriDatasetType.esriDTFeatureClass
            End Get
        End Property

        Public Overrides ReadOnly Property FullName As IName
            Get
                Dim n As New FeatureClassNameClass() With {.Name = Name, .WorkspaceName = Owner.MakeName(), .ShapeType = ShapeType, .ShapeFieldName = ShapeFieldName}
                If Dataset IsNot Nothing Then n.FeatureDatasetName = CType(Dataset.FullName, IDatasetName)
                Return n
            End Get
        End Property

        Public ReadOnly Property ShapeType As esriGeometryType Implements IFeatureClass.ShapeType
            Get
                Dim d As IGeometryDef = GeomDef
                Return If(d Is Nothing, esriGeometryType.esriGeometryNull, d.GeometryType)
            End Get
        End Property

        Public ReadOnly Property ShapeFieldName As String Implements IFeatureClass.ShapeFieldName
            Get
                Dim i As Integer = ShapeIndex
                Return If(i < 0, "", FieldList.Field(i).Name)
            End Get
        End Property

        Public ReadOnly Property FeatureType As esriFeatureType Implements IFeatureClass.FeatureType
            Get
                ' Always reports a simple feature class. ArcObjects reports the class's actual
                ' feature type, such as annotation or dimension.
                Return esriFeatureType.esriFTSimple
            End Get
        End Property

        Public ReadOnly Property FeatureDataset As IFeatureDataset Implements IFeatureClass.FeatureDataset
            Get
                Return Dataset
            End Get
        End Property

        Public ReadOnly Property SpatialReference As ISpatialReference Implements IGeoDataset.SpatialReference
            Get
                Dim d As IGeometryDef = GeomDef
                Return If(d Is Nothing, Nothing, d.SpatialReference)
            End Get
        End Property

        ''' <summary>The envelope of all the shapes.</summary>
        Public ReadOnly Property Extent As IEnvelope Implements IGeoDataset.Extent
            Get
                Dim env As New EnvelopeClass()
                Dim first As Boolean = True
                Dim si As Integer = ShapeIndex
                For Each oid As Integer In Rows.Keys
                    Dim g As IGeometry = GetRow(oid).ShapeAt(si)
                    If g Is Nothing OrElse g.IsEmpty Then Continue For
                    Dim e As IEnvelope = g.Envelope
                    If first Then
                        env.PutCoords(e.XMin, e.YMin, e.XMax, e.YMax)
                        first = False
                    Else
                        env.PutCoords(Math.Min(env.XMin, e.XMin), Math.Min(env.YMin, e.YMin), Math.Max(env.XMax, e.XMax), Math.Max(env.YMax, e.YMax))
                    End If
                Next
                env.SpatialReference = SpatialReference
                Return env
            End Get
        End Property

        Public Function CreateFeature() As IFeature Implements IFeatureClass.CreateFeature
            Return CType(CreateRow(), IFeature)
        End Function

        Public Function GetFeature(ByVal ID As Integer) As IFeature Implements IFeatureClass.GetFeature
            Return CType(GetRow(ID), IFeature)
        End Function

        Public Function CreateFeatureBuffer() As IFeatureBuffer Implements IFeatureClass.CreateFeatureBuffer
            Return CType(CreateRowBuffer(), IFeatureBuffer)
        End Function

        Public Function SearchFeatures(ByVal filter As IQueryFilter, ByVal Recycling As Boolean) As IFeatureCursor Implements IFeatureClass.Search
            Return CType(Search(filter, Recycling), IFeatureCursor)
        End Function

        Public Function InsertFeatures(ByVal useBuffering As Boolean) As IFeatureCursor Implements IFeatureClass.Insert
            Return CType(Insert(useBuffering), IFeatureCursor)
        End Function

        Public Function FeatureCount(ByVal filter As IQueryFilter) As Integer Implements IFeatureClass.FeatureCount
            Return RowCount(filter)
        End Function

        Public Function SelectFeatures(ByVal filter As IQueryFilter, ByVal selType As esriSelectionType, ByVal selOption As esriSelectionOption, ByVal selectionContainer As IWorkspace) As ISelectionSet Implements IFeatureClass.Select
            Return [Select](filter, selType, selOption, selectionContainer)
        End Function

        Friend Overrides Function NewRowObject(ByVal oid As Integer, ByVal values() As Object, ByVal isNew As Boolean) As StandInRow
            Return New StandInFeature(Me, oid, values, isNew)
        End Function

        ''' <summary>Shapes read for spatial filters, by object ID, with the text they were read
        ''' from (a stored row gets new text) and their envelope.</summary>
        Private ReadOnly m_shapes As New Dictionary(Of Integer, Tuple(Of String, IGeometry, Double()))

        ''' <summary>The test of a spatial filter's relation on a row's shape (envelopes first).</summary>
        Friend Overrides Function SpatialTest(ByVal filter As ISpatialFilter) As Func(Of Integer, Object(), Boolean)
            If filter Is Nothing OrElse filter.Geometry Is Nothing Then Return Nothing
            Dim si As Integer = ShapeIndex
            If filter.GeometryField IsNot Nothing AndAlso filter.GeometryField <> "" AndAlso FindField(filter.GeometryField) >= 0 Then si = FindField(filter.GeometryField)
            Dim query As IGeometry = filter.Geometry
            ' Only SpatialRel is read from the filter. The filter's SpatialRelDescription, which
            ' ArcObjects uses when the relation is esriSpatialRelRelation, is ignored, and so is
            ' its SearchOrder.
            Dim rel As esriSpatialRelEnum = filter.SpatialRel
            Dim kind As esriGeometryType = ShapeType
            If query.IsEmpty Then Return Function(oid, values) False
            Dim qe As IEnvelope = query.Envelope
            Return Function(oid, values)
                       Dim v As Object = values(si)
                       Dim text As String = TryCast(v, String)
                       If text Is Nothing Then Return TypeOf v Is IGeometry AndAlso NtsGeometry.Satisfies(query, CType(v, IGeometry), rel)
                       Dim c As Tuple(Of String, IGeometry, Double()) = Nothing
                       If Not m_shapes.TryGetValue(oid, c) OrElse Not ReferenceEquals(c.Item1, text) Then
                           Dim g As IGeometry = GeometryText.FromWkt(text, kind)
                           Dim e As IEnvelope = If(g Is Nothing OrElse g.IsEmpty, Nothing, g.Envelope)
                           c = Tuple.Create(text, g, If(e Is Nothing, Nothing, New Double() {e.XMin, e.YMin, e.XMax, e.YMax}))
                           m_shapes(oid) = c
                       End If
                       If c.Item2 Is Nothing OrElse c.Item3 Is Nothing Then Return False
                       Dim b() As Double = c.Item3
                       If b(0) > qe.XMax OrElse b(2) < qe.XMin OrElse b(1) > qe.YMax OrElse b(3) < qe.YMin Then Return False
                       Return NtsGeometry.Satisfies(query, c.Item2, rel)
                   End Function
        End Function

        Friend Overrides Sub WriteDeclarations(ByVal w As IO.TextWriter)
            Dim d As IGeometryDef = GeomDef
            Dim shape As String = "point"
            Select Case ShapeType
                Case esriGeometryType.esriGeometryMultipoint : shape = "multipoint"
                Case esriGeometryType.esriGeometryPolyline : shape = "polyline"
                Case esriGeometryType.esriGeometryPolygon : shape = "polygon"
                Case esriGeometryType.esriGeometryMultiPatch : shape = "multipatch"
            End Select
            w.WriteLine("!features " & shape & If(d IsNot Nothing AndAlso d.HasZ, " Z", "") & If(d IsNot Nothing AndAlso d.HasM, " M", ""))
            Dim sr As ISpatialReference = SpatialReference
            If sr IsNot Nothing AndAlso Not String.IsNullOrEmpty(sr.Name) AndAlso Not TypeOf sr Is IUnknownCoordinateSystem Then
                Dim pcs As IProjectedCoordinateSystem = TryCast(sr, IProjectedCoordinateSystem)
                Dim unit As String = If(pcs IsNot Nothing AndAlso pcs.CoordinateUnit IsNot Nothing, " " & pcs.CoordinateUnit.Name.Replace(" ", "_"), "")
                w.WriteLine("!spatialreference " & sr.Name.Replace(" ", "_") & unit)
            End If
        End Sub

    End Class

End Namespace
