' Stand-in for the host's system tools that the parts run by name through the geoprocessor
' (MakeQueryTable, Statistics, CopyFeatures, JoinField, Delete, CreateFeatureDataset,
' CreateFeatureclass, Dissolve, RasterToGeodatabase, CalculateDefaultGridIndex) and the outside
' tool AssignHydroID of the surface water toolbox: each does its plain work on the stand-in data.
Imports System.Globalization
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.StandIn

Namespace ESRI.ArcGIS.Geoprocessor

    Partial Public Class Geoprocessor

        Shared Sub New()
            SystemTools("MakeQueryTable_management") = AddressOf GPSystemTools.MakeQueryTable
            SystemTools("Statistics_analysis") = AddressOf GPSystemTools.Statistics
            SystemTools("CopyFeatures_management") = AddressOf GPSystemTools.CopyFeatures
            SystemTools("JoinField_management") = AddressOf GPSystemTools.JoinField
            SystemTools("Delete_management") = AddressOf GPSystemTools.Delete
            SystemTools("CreateFeatureDataset_management") = AddressOf GPSystemTools.CreateFeatureDataset
            SystemTools("CreateFeatureclass_management") = AddressOf GPSystemTools.CreateFeatureclass
            SystemTools("Dissolve_management") = AddressOf GPSystemTools.Dissolve
            SystemTools("RasterToGeodatabase_conversion") = AddressOf GPSystemTools.RasterToGeodatabase
            SystemTools("CalculateDefaultGridIndex_management") = AddressOf GPSystemTools.CalculateDefaultGridIndex
            SystemTools("AssignHydroID_archydro") = AddressOf GPSystemTools.AssignHydroID
        End Sub

    End Class

    Friend Module GPSystemTools

        ' ---- values given to the tools: text, GP values, datasets, workspaces ----

        Function Arg(ByVal values As IVariantArray, ByVal index As Integer) As Object
            If values Is Nothing OrElse index >= values.Count Then Return Nothing
            Return values.Element(index)
        End Function

        ''' <summary>The text of a value: a path for datasets and workspaces.</summary>
        Function ArgText(ByVal values As IVariantArray, ByVal index As Integer) As String
            Return TextOf(Arg(values, index))
        End Function

        Function TextOf(ByVal o As Object) As String
            If o Is Nothing OrElse TypeOf o Is DBNull Then Return ""
            If TypeOf o Is String Then Return CStr(o).Trim()
            If TypeOf o Is IGPValue Then Return CType(o, IGPValue).GetAsText()
            If TypeOf o Is ESRI.ArcGIS.Carto.IFeatureLayer Then o = CType(o, ESRI.ArcGIS.Carto.IFeatureLayer).FeatureClass
            If TypeOf o Is IDataset Then Return PathOf(CType(o, IDataset))
            If TypeOf o Is IWorkspace Then Return CType(o, IWorkspace).PathName
            Return Convert.ToString(o, CultureInfo.InvariantCulture)
        End Function

        ''' <summary>The catalog path of a dataset (workspace, feature dataset, name).</summary>
        Function PathOf(ByVal ds As IDataset) As String
            If ds.Workspace Is Nothing Then Return ds.Name
            If TypeOf ds Is IWorkspace Then Return CType(ds, IWorkspace).PathName
            Dim fc As IFeatureClass = TryCast(ds, IFeatureClass)
            If fc IsNot Nothing AndAlso fc.FeatureDataset IsNot Nothing Then
                Return ds.Workspace.PathName & "/" & CType(fc.FeatureDataset, IDataset).Name & "/" & ds.Name
            End If
            Return ds.Workspace.PathName & "/" & ds.Name
        End Function

        ''' <summary>The dataset a value names (a layer's feature class and filter, a view, a path).</summary>
        Function DatasetOf(ByVal o As Object, <Runtime.InteropServices.Out> ByRef filter As IQueryFilter) As IDataset
            filter = Nothing
            If TypeOf o Is ESRI.ArcGIS.Carto.IFeatureLayer Then
                Dim where As String = GPData.LayerWhereClause(CType(o, ESRI.ArcGIS.Carto.ILayer))
                If where <> "" Then filter = New QueryFilterClass() With {.WhereClause = where}
                Return TryCast(CType(o, ESRI.ArcGIS.Carto.IFeatureLayer).FeatureClass, IDataset)
            End If
            If TypeOf o Is IDataset Then Return CType(o, IDataset)
            Dim text As String = TextOf(o)
            Dim named As Object = GPData.Resolve(text)
            If TypeOf named Is ESRI.ArcGIS.Carto.IFeatureLayer Then Return DatasetOf(named, filter)
            Dim ds As IDataset = GPData.OpenByText(text)
            If ds Is Nothing Then Throw New ArgumentException("ERROR 000732: Dataset " & text & " does not exist or is not supported")
            Return ds
        End Function

        Function DatasetOf(ByVal o As Object) As IDataset
            Dim f As IQueryFilter = Nothing
            Return DatasetOf(o, f)
        End Function

        Function IsGeodatabase(ByVal path As String) As Boolean
            Return path.EndsWith(".gdb", StringComparison.OrdinalIgnoreCase) OrElse path.EndsWith(".mdb", StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>The workspace of a folder: a geodatabase (.gdb / .mdb) or a plain folder.</summary>
        Function OpenWorkspace(ByVal path As String) As IWorkspace
            Dim p As String = path.Replace("\"c, "/"c).TrimEnd("/"c)
            Dim factory As IWorkspaceFactory
            If p.EndsWith(".gdb", StringComparison.OrdinalIgnoreCase) Then
                factory = New ESRI.ArcGIS.DataSourcesGDB.FileGDBWorkspaceFactoryClass()
            ElseIf p.EndsWith(".mdb", StringComparison.OrdinalIgnoreCase) Then
                factory = New ESRI.ArcGIS.DataSourcesGDB.AccessWorkspaceFactoryClass()
            Else
                factory = New ESRI.ArcGIS.DataSourcesFile.ShapefileWorkspaceFactoryClass()
            End If
            Return factory.OpenFromFile(p, 0)
        End Function

        ''' <summary>Splits an output path into its workspace, feature dataset (or Nothing) and name.</summary>
        Sub SplitOutput(ByVal path As String, <Runtime.InteropServices.Out> ByRef ws As IWorkspace, <Runtime.InteropServices.Out> ByRef fds As IFeatureDataset, <Runtime.InteropServices.Out> ByRef name As String)
            Dim p As String = path.Replace("\"c, "/"c).TrimEnd("/"c)
            Dim parent As String = p.Substring(0, Math.Max(p.LastIndexOf("/"c), 0))
            name = p.Substring(p.LastIndexOf("/"c) + 1)
            If name.EndsWith(".shp", StringComparison.OrdinalIgnoreCase) OrElse name.EndsWith(".dbf", StringComparison.OrdinalIgnoreCase) Then name = name.Substring(0, name.Length - 4)
            fds = Nothing
            Dim grand As String = parent.Substring(0, Math.Max(parent.LastIndexOf("/"c), 0))
            If Not IsGeodatabase(parent) AndAlso IsGeodatabase(grand) Then
                ws = OpenWorkspace(grand)
                fds = CType(ws, IFeatureWorkspace).OpenFeatureDataset(parent.Substring(parent.LastIndexOf("/"c) + 1))
            Else
                If parent = "" Then Throw New ArgumentException("ERROR 000725: The output " & path & " has no workspace")
                ws = OpenWorkspace(parent)
            End If
        End Sub

        ''' <summary>Deletes the dataset at a path when there is one (outputs are overwritten).</summary>
        Sub DeleteExisting(ByVal path As String)
            ' Outputs are deleted whatever the geoprocessor's OverwriteOutput says. The real
            ' geoprocessor instead fails with error 000725 when an output already exists and
            ' overwriting is off.
            Dim old As IDataset = GPData.OpenPath(path)
            If old IsNot Nothing Then old.Delete()
        End Sub

        Function NewField(ByVal name As String, ByVal type As esriFieldType, Optional ByVal length As Integer = 0) As IField
            Dim f As New FieldClass()
            Dim e As IFieldEdit = f
            e.Name_2 = name
            e.Type_2 = type
            If length > 0 Then e.Length_2 = length
            Return f
        End Function

        Function CopyField(ByVal source As IField, ByVal name As String) As IField
            Dim f As IField = If(TypeOf source Is IClone, CType(CType(source, IClone).Clone(), IField), source)
            CType(f, IFieldEdit).Name_2 = name
            Return f
        End Function

        ''' <summary>Creates a table at a path with the fields (an OBJECTID field first).</summary>
        Function CreateTableAt(ByVal path As String, ByVal fields As IFields) As ITable
            DeleteExisting(path)
            Dim ws As IWorkspace = Nothing, fds As IFeatureDataset = Nothing, name As String = Nothing
            SplitOutput(path, ws, fds, name)
            Return CType(ws, IFeatureWorkspace).CreateTable(name, fields, Nothing, Nothing, "")
        End Function

        Function CreateFeatureClassAt(ByVal path As String, ByVal fields As IFields, ByVal shapeFieldName As String) As IFeatureClass
            DeleteExisting(path)
            Dim ws As IWorkspace = Nothing, fds As IFeatureDataset = Nothing, name As String = Nothing
            SplitOutput(path, ws, fds, name)
            If fds IsNot Nothing Then Return fds.CreateFeatureClass(name, fields, Nothing, Nothing, esriFeatureType.esriFTSimple, shapeFieldName, "")
            Return CType(ws, IFeatureWorkspace).CreateFeatureClass(name, fields, Nothing, Nothing, esriFeatureType.esriFTSimple, shapeFieldName, "")
        End Function

        Function Rows(ByVal table As ITable, ByVal filter As IQueryFilter) As List(Of IRow)
            Dim list As New List(Of IRow)
            Dim cursor As ICursor = table.Search(filter, False)
            Dim row As IRow = cursor.NextRow()
            While row IsNot Nothing
                list.Add(row)
                row = cursor.NextRow()
            End While
            Return list
        End Function

        ''' <summary>Inserts rows of values (by field index of the target) into a table.</summary>
        Sub InsertRows(ByVal table As ITable, ByVal rows As IEnumerable(Of Dictionary(Of Integer, Object)))
            Dim cursor As ICursor = table.Insert(True)
            For Each values As Dictionary(Of Integer, Object) In rows
                Dim buffer As IRowBuffer = table.CreateRowBuffer()
                For Each kv As KeyValuePair(Of Integer, Object) In values
                    buffer.Value(kv.Key) = If(kv.Value, DBNull.Value)
                Next
                cursor.InsertRow(buffer)
            Next
            cursor.Flush()
        End Sub

        Function OutputValue(ByVal path As String, ByVal isFeatureClass As Boolean) As IGPValue
            Dim v As IGPValue = If(isFeatureClass, CType(New DEFeatureClassClass(), IGPValue), New GPTableViewClass())
            v.SetAsText(path)
            Return v
        End Function

        Function SplitList(ByVal text As String) As List(Of String)
            Return text.Split(";"c).Select(Function(s) s.Trim().Trim("'"c, """"c)).Where(Function(s) s <> "").ToList()
        End Function

        Function Unqualified(ByVal name As String) As String
            Return name.Substring(name.LastIndexOf("."c) + 1)
        End Function

        ''' <summary>The index of a field given qualified ("table.field") or not.</summary>
        Function FieldIndex(ByVal fields As IFields, ByVal name As String) As Integer
            Dim i As Integer = fields.FindField(name)
            If i < 0 Then i = fields.FindField(Unqualified(name))
            If i < 0 Then
                For j As Integer = 0 To fields.FieldCount - 1
                    If String.Equals(Unqualified(fields.Field(j).Name), Unqualified(name), StringComparison.OrdinalIgnoreCase) Then Return j
                Next
            End If
            Return i
        End Function

        ' ---- MakeQueryTable(in_table, out_table, key_field_option, key_fields, fields, where) ----

        Private Class JoinInput
            Public Name As String
            Public Table As ITable
            Public Rows As List(Of IRow)
        End Class

        ''' <summary>Joins the tables ("a;b", paths or names) on the where clause into an in-memory
        ''' view of the given name: a feature class when one table has shapes (the first shape
        ''' field), else a table; with several tables its fields are named "table.field".</summary>
        Function MakeQueryTable(ByVal values As IVariantArray) As Object
            ' The key field option and key fields (values 2 and 3) are never read, so the view
            ' always gets a fresh sequential OBJECTID. The real tool can instead take its object
            ' IDs from the named key fields.
            Dim inputs As New List(Of JoinInput)
            For Each part As String In SplitList(ArgText(values, 0))
                Dim ds As IDataset = DatasetOf(part)
                inputs.Add(New JoinInput With {.Name = ds.Name, .Table = CType(ds, ITable), .Rows = Rows(CType(ds, ITable), Nothing)})
            Next
            If inputs.Count = 0 Then Throw New ArgumentException("ERROR 000735: Input Tables: Value is required")
            Dim outName As String = ArgText(values, 1)
            If outName = "" Then Throw New ArgumentException("ERROR 000735: Table Name: Value is required")
            Dim wanted As List(Of String) = SplitList(ArgText(values, 4)).Select(Function(s) s.Split(" "c)(0)).ToList()
            Dim qualify As Boolean = inputs.Count > 1

            ' A name in the clause ("table.field" or "field") as one index over all the tables:
            ' table * Stride + field.
            Const Stride As Integer = 100000
            Dim locate As Func(Of String, Integer) =
                Function(name As String)
                    name = name.Trim("["c, "]"c, """"c)
                    Dim dot As Integer = name.LastIndexOf("."c)
                    For t As Integer = 0 To inputs.Count - 1
                        If dot > 0 AndAlso Not String.Equals(name.Substring(0, dot), inputs(t).Name, StringComparison.OrdinalIgnoreCase) Then Continue For
                        Dim i As Integer = inputs(t).Table.Fields.FindField(name.Substring(dot + 1))
                        If i >= 0 Then Return t * Stride + i
                    Next
                    Return -1
                End Function

            ' The clauses joined by AND at the top, each with the tables it reads; an equality of
            ' two fields is also kept as a join key.
            Dim conjuncts As New List(Of WhereClause)
            Dim tablesOf As New List(Of HashSet(Of Integer))
            Dim keys As New List(Of Integer())
            For Each text As String In TopLevelConjuncts(ArgText(values, 5))
                Dim used As New HashSet(Of Integer)
                conjuncts.Add(New WhereClause(text, Function(n)
                                                         Dim at As Integer = locate(n)
                                                         If at >= 0 Then used.Add(at \ Stride)
                                                         Return at
                                                     End Function))
                tablesOf.Add(used)
                Dim m As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(text, "^\s*([\w\.\[\]""]+)\s*=\s*([\w\.\[\]""]+)\s*$")
                Dim a As Integer = If(m.Success, locate(m.Groups(1).Value), -1)
                Dim b As Integer = If(m.Success, locate(m.Groups(2).Value), -1)
                keys.Add(If(a >= 0 AndAlso b >= 0 AndAlso a \ Stride <> b \ Stride, New Integer() {a, b}, Nothing))
            Next
            Dim valueOf As Func(Of IRow(), Func(Of Integer, Object)) =
                Function(tuple As IRow()) Function(at As Integer)
                                               Dim t As Integer = at \ Stride
                                               If t >= tuple.Length OrElse tuple(t) Is Nothing Then Return Nothing
                                               Return tuple(t).Value(at Mod Stride)
                                           End Function

            ' Join: one table after the other, on a key with the tables already joined where there
            ' is one, each clause applied as soon as its tables are there.
            Dim applied(conjuncts.Count - 1) As Boolean
            Dim tuples As New List(Of IRow())
            For Each r As IRow In inputs(0).Rows
                tuples.Add(New IRow() {r})
            Next
            Dim applyReady As Action(Of Integer) =
                Sub(joined As Integer)
                    For c As Integer = 0 To conjuncts.Count - 1
                        If applied(c) OrElse tablesOf(c).Any(Function(t) t >= joined) Then Continue For
                        applied(c) = True
                        Dim clause As WhereClause = conjuncts(c)
                        tuples = tuples.Where(Function(tp) clause.Matches(valueOf(tp))).ToList()
                    Next
                End Sub
            applyReady(1)
            For t As Integer = 1 To inputs.Count - 1
                Dim keyHere As Integer = -1, keyThere As Integer = -1
                For c As Integer = 0 To conjuncts.Count - 1
                    If applied(c) OrElse keys(c) Is Nothing Then Continue For
                    Dim a As Integer = keys(c)(0), b As Integer = keys(c)(1)
                    If a \ Stride = t AndAlso b \ Stride < t Then keyHere = a : keyThere = b : Exit For
                    If b \ Stride = t AndAlso a \ Stride < t Then keyHere = b : keyThere = a : Exit For
                Next
                Dim joinedTuples As New List(Of IRow())
                Dim index As New Dictionary(Of String, List(Of IRow))
                For Each r As IRow In inputs(t).Rows
                    Dim k As String = If(keyHere < 0, "", KeyText(r.Value(keyHere Mod Stride)))
                    If k Is Nothing Then Continue For
                    If Not index.ContainsKey(k) Then index(k) = New List(Of IRow)
                    index(k).Add(r)
                Next
                For Each tp As IRow() In tuples
                    Dim k As String = If(keyThere < 0, "", KeyText(valueOf(tp)(keyThere)))
                    Dim matches As List(Of IRow) = Nothing
                    If k Is Nothing OrElse Not index.TryGetValue(k, matches) Then Continue For
                    For Each r As IRow In matches
                        Dim n(t) As IRow
                        System.Array.Copy(tp, n, t)
                        n(t) = r
                        joinedTuples.Add(n)
                    Next
                Next
                tuples = joinedTuples
                applyReady(t + 1)
            Next

            ' The view's fields: an OBJECTID, the shape of the first table that has one, the rest.
            Dim fields As New FieldsClass()
            fields.AddField(NewField("OBJECTID", esriFieldType.esriFieldTypeOID))
            Dim sources As New List(Of Tuple(Of Integer, Integer))
            Dim shapeName As String = Nothing
            For t As Integer = 0 To inputs.Count - 1
                Dim tf As IFields = inputs(t).Table.Fields
                For i As Integer = 0 To tf.FieldCount - 1
                    Dim f As IField = tf.Field(i)
                    Dim name As String = If(qualify, inputs(t).Name & "." & f.Name, f.Name)
                    If f.Type = esriFieldType.esriFieldTypeOID AndAlso Not qualify Then Continue For
                    If f.Type = esriFieldType.esriFieldTypeGeometry Then
                        If shapeName IsNot Nothing Then Continue For
                        shapeName = name
                    ElseIf wanted.Count > 0 AndAlso Not wanted.Any(Function(w) String.Equals(w, name, StringComparison.OrdinalIgnoreCase) OrElse String.Equals(w, inputs(t).Name & "." & f.Name, StringComparison.OrdinalIgnoreCase)) Then
                        Continue For
                    End If
                    Dim copy As IField = CopyField(f, name)
                    If f.Type = esriFieldType.esriFieldTypeOID Then CType(copy, IFieldEdit).Type_2 = esriFieldType.esriFieldTypeInteger
                    fields.AddField(copy)
                    sources.Add(Tuple.Create(t, i))
                Next
            Next
            Dim scratch As IFeatureWorkspace = CType(New ESRI.ArcGIS.DataSourcesGDB.ScratchWorkspaceFactory().DefaultScratchWorkspace, IFeatureWorkspace)
            Dim viewName As String = outName & "_" & Guid.NewGuid().ToString("N").Substring(0, 8)
            Dim view As ITable
            If shapeName IsNot Nothing Then
                view = CType(scratch.CreateFeatureClass(viewName, fields, Nothing, Nothing, esriFeatureType.esriFTSimple, shapeName, ""), ITable)
            Else
                view = scratch.CreateTable(viewName, fields, Nothing, Nothing, "")
            End If
            InsertRows(view, tuples.Select(Function(tp)
                                               Dim d As New Dictionary(Of Integer, Object)
                                               For s As Integer = 0 To sources.Count - 1
                                                   d(s + 1) = tp(sources(s).Item1).Value(sources(s).Item2)
                                               Next
                                               Return d
                                           End Function))
            SyncLock GPData.Views
                GPData.Views(outName) = view
            End SyncLock
            Dim result As New GPTableViewClass()
            result.SetAsText(outName)
            Return result
        End Function

        ''' <summary>The clauses of a where clause joined by AND outside parentheses and quotes.</summary>
        Private Function TopLevelConjuncts(ByVal text As String) As List(Of String)
            Dim parts As New List(Of String)
            Dim depth As Integer = 0, quoted As Boolean = False, start As Integer = 0
            For i As Integer = 0 To text.Length - 1
                Dim c As Char = text(i)
                If c = "'"c Then quoted = Not quoted
                If quoted Then Continue For
                If c = "("c Then depth += 1
                If c = ")"c Then depth -= 1
                If depth = 0 AndAlso i + 5 <= text.Length AndAlso String.Compare(text, i, " AND ", 0, 5, StringComparison.OrdinalIgnoreCase) = 0 Then
                    parts.Add(text.Substring(start, i - start))
                    start = i + 5
                End If
            Next
            parts.Add(text.Substring(start))
            Return parts.Select(Function(p) p.Trim()).Where(Function(p) p <> "").ToList()
        End Function

        Private Function IsNull(ByVal v As Object) As Boolean
            Return v Is Nothing OrElse TypeOf v Is DBNull
        End Function

        Private Function AsNumber(ByVal v As Object, ByRef d As Double) As Boolean
            If IsNull(v) OrElse TypeOf v Is Boolean OrElse TypeOf v Is Date Then Return False
            Return Double.TryParse(Convert.ToString(v, CultureInfo.InvariantCulture), NumberStyles.Float, CultureInfo.InvariantCulture, d)
        End Function

        ''' <summary>A value as a join or group key: numbers by value, else their text.</summary>
        Private Function KeyText(ByVal v As Object) As String
            If IsNull(v) Then Return Nothing
            Dim d As Double
            If AsNumber(v, d) Then Return d.ToString("R", CultureInfo.InvariantCulture)
            Return Convert.ToString(v, CultureInfo.InvariantCulture)
        End Function

        ' ---- Statistics(in_table, out_table, "field STAT;...", case_field) ----

        ''' <summary>One row per distinct case value: the case fields, FREQUENCY and STAT_field
        ''' (SUM, MEAN, MIN, MAX, RANGE, STD, COUNT, FIRST, LAST) of each statistic asked.</summary>
        Function Statistics(ByVal values As IVariantArray) As Object
            Dim filter As IQueryFilter = Nothing
            Dim input As ITable = CType(DatasetOf(Arg(values, 0), filter), ITable)
            Dim outPath As String = ArgText(values, 1)
            Dim stats As New List(Of Tuple(Of Integer, String))
            For Each s As String In SplitList(ArgText(values, 2))
                Dim parts As String() = s.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
                Dim i As Integer = FieldIndex(input.Fields, parts(0))
                If i < 0 Then Throw New ArgumentException("ERROR 000728: Field " & parts(0) & " does not exist within table")
                stats.Add(Tuple.Create(i, If(parts.Length > 1, parts(1).ToUpperInvariant(), "SUM")))
            Next
            Dim cases As New List(Of Integer)
            For Each c As String In ArgText(values, 3).Split(New Char() {";"c, " "c}, StringSplitOptions.RemoveEmptyEntries)
                Dim i As Integer = FieldIndex(input.Fields, c)
                If i < 0 Then Throw New ArgumentException("ERROR 000728: Field " & c & " does not exist within table")
                cases.Add(i)
            Next

            Dim fields As New FieldsClass()
            fields.AddField(NewField("OBJECTID", esriFieldType.esriFieldTypeOID))
            For Each c As Integer In cases
                fields.AddField(CopyField(input.Fields.Field(c), Unqualified(input.Fields.Field(c).Name)))
            Next
            fields.AddField(NewField("FREQUENCY", esriFieldType.esriFieldTypeInteger))
            For Each st As Tuple(Of Integer, String) In stats
                Dim src As IField = input.Fields.Field(st.Item1)
                Dim name As String = st.Item2 & "_" & Unqualified(src.Name)
                If st.Item2 = "COUNT" Then
                    fields.AddField(NewField(name, esriFieldType.esriFieldTypeInteger))
                ElseIf (st.Item2 = "FIRST" OrElse st.Item2 = "LAST" OrElse st.Item2 = "MIN" OrElse st.Item2 = "MAX") AndAlso Not IsNumeric(src.Type) Then
                    fields.AddField(CopyField(src, name))
                Else
                    fields.AddField(NewField(name, esriFieldType.esriFieldTypeDouble))
                End If
            Next

            Dim groups As New Dictionary(Of String, List(Of IRow))
            Dim order As New List(Of String)
            For Each r As IRow In Rows(input, filter)
                Dim key As String = String.Join(ChrW(1), cases.Select(Function(c) If(KeyText(r.Value(c)), ChrW(0))))
                If Not groups.ContainsKey(key) Then groups(key) = New List(Of IRow) : order.Add(key)
                groups(key).Add(r)
            Next
            Dim out As ITable = CreateTableAt(outPath, fields)
            InsertRows(out, order.Select(Function(key)
                                             Dim group As List(Of IRow) = groups(key)
                                             Dim d As New Dictionary(Of Integer, Object)
                                             Dim col As Integer = 1
                                             For Each c As Integer In cases
                                                 d(col) = group(0).Value(c) : col += 1
                                             Next
                                             d(col) = group.Count : col += 1
                                             For Each st As Tuple(Of Integer, String) In stats
                                                 d(col) = Statistic(st.Item2, group.Select(Function(r) r.Value(st.Item1)).ToList()) : col += 1
                                             Next
                                             Return d
                                         End Function))
            Return OutputValue(outPath, False)
        End Function

        Private Function IsNumeric(ByVal t As esriFieldType) As Boolean
            Return t = esriFieldType.esriFieldTypeDouble OrElse t = esriFieldType.esriFieldTypeSingle OrElse t = esriFieldType.esriFieldTypeInteger OrElse t = esriFieldType.esriFieldTypeSmallInteger OrElse t = esriFieldType.esriFieldTypeOID
        End Function

        Private Function Statistic(ByVal stat As String, ByVal all As List(Of Object)) As Object
            Dim present As List(Of Object) = all.Where(Function(v) Not IsNull(v)).ToList()
            Select Case stat
                Case "COUNT" : Return present.Count
                Case "FIRST" : Return If(all.Count > 0, all(0), Nothing)
                Case "LAST" : Return If(all.Count > 0, all(all.Count - 1), Nothing)
            End Select
            If present.Count = 0 Then Return Nothing
            Dim nums As New List(Of Double)
            For Each v As Object In present
                Dim d As Double
                If AsNumber(v, d) Then nums.Add(d)
            Next
            If nums.Count = 0 Then
                If stat = "MIN" Then Return present.OrderBy(Function(v) v, Comparer(Of Object).Create(AddressOf WhereClause.CompareValues)).First()
                If stat = "MAX" Then Return present.OrderBy(Function(v) v, Comparer(Of Object).Create(AddressOf WhereClause.CompareValues)).Last()
                Return Nothing
            End If
            Select Case stat
                Case "SUM" : Return nums.Sum()
                Case "MEAN" : Return nums.Average()
                Case "MIN" : Return nums.Min()
                Case "MAX" : Return nums.Max()
                Case "RANGE" : Return nums.Max() - nums.Min()
                Case "STD"
                    Dim m As Double = nums.Average()
                    Return Math.Sqrt(nums.Sum(Function(x) (x - m) * (x - m)) / nums.Count)
            End Select
            Throw New ArgumentException("ERROR 000800: The statistic " & stat & " is not a member of SUM | MEAN | MIN | MAX | RANGE | STD | COUNT | FIRST | LAST")
        End Function

        ' ---- CopyFeatures(in_features, out_feature_class) ----

        Function CopyFeatures(ByVal values As IVariantArray) As Object
            Dim filter As IQueryFilter = Nothing
            Dim fc As IFeatureClass = TryCast(DatasetOf(Arg(values, 0), filter), IFeatureClass)
            If fc Is Nothing Then Throw New ArgumentException("ERROR 000732: Input Features: " & ArgText(values, 0) & " is not a feature class")
            Dim outPath As String = ArgText(values, 1)
            Dim fields As IFields = CType(CType(fc.Fields, IClone).Clone(), IFields)
            Dim out As IFeatureClass = CreateFeatureClassAt(outPath, fields, fc.ShapeFieldName)
            CopyRows(CType(fc, ITable), filter, CType(out, ITable))
            Return OutputValue(outPath, True)
        End Function

        ''' <summary>Copies the rows (values by field name, the object ID left to the target).</summary>
        Sub CopyRows(ByVal source As ITable, ByVal filter As IQueryFilter, ByVal target As ITable)
            Dim map As New List(Of Tuple(Of Integer, Integer))
            For i As Integer = 0 To source.Fields.FieldCount - 1
                Dim f As IField = source.Fields.Field(i)
                If f.Type = esriFieldType.esriFieldTypeOID Then Continue For
                Dim j As Integer = target.Fields.FindField(f.Name)
                If j >= 0 AndAlso target.Fields.Field(j).Type <> esriFieldType.esriFieldTypeOID Then map.Add(Tuple.Create(i, j))
            Next
            InsertRows(target, Rows(source, filter).Select(Function(r) map.ToDictionary(Function(m) m.Item2, Function(m) r.Value(m.Item1))))
        End Sub

        ' ---- JoinField(in_data, in_field, join_table, join_field, fields) ----

        ''' <summary>Adds the join table's fields (all but its object ID and join field where none
        ''' are named) to the input and fills them from the first join row of each key.</summary>
        Function JoinField(ByVal values As IVariantArray) As Object
            Dim target As ITable = CType(DatasetOf(Arg(values, 0)), ITable)
            Dim inField As Integer = FieldIndex(target.Fields, ArgText(values, 1))
            Dim join As ITable = CType(DatasetOf(Arg(values, 2)), ITable)
            Dim joinIndex As Integer = FieldIndex(join.Fields, ArgText(values, 3))
            If inField < 0 Then Throw New ArgumentException("ERROR 000728: Field " & ArgText(values, 1) & " does not exist within table")
            If joinIndex < 0 Then Throw New ArgumentException("ERROR 000728: Field " & ArgText(values, 3) & " does not exist within table")
            Dim names As List(Of String) = SplitList(ArgText(values, 4))
            Dim copied As New List(Of Tuple(Of Integer, Integer))
            For i As Integer = 0 To join.Fields.FieldCount - 1
                Dim f As IField = join.Fields.Field(i)
                If f.Type = esriFieldType.esriFieldTypeOID OrElse f.Type = esriFieldType.esriFieldTypeGeometry Then Continue For
                If names.Count > 0 Then
                    If Not names.Any(Function(n) String.Equals(n, f.Name, StringComparison.OrdinalIgnoreCase)) Then Continue For
                ElseIf i = joinIndex Then
                    Continue For
                End If
                Dim name As String = Unqualified(f.Name)
                ' A joined field whose name already exists in the input is not added again; the
                ' existing field is refilled from the join row. The real tool instead adds the
                ' joined field under a new unique name.
                If target.Fields.FindField(name) < 0 Then target.AddField(CopyField(f, name))
                copied.Add(Tuple.Create(i, target.Fields.FindField(name)))
            Next
            Dim byKey As New Dictionary(Of String, IRow)
            For Each r As IRow In Rows(join, Nothing)
                Dim k As String = KeyText(r.Value(joinIndex))
                If k IsNot Nothing AndAlso Not byKey.ContainsKey(k) Then byKey(k) = r
            Next
            For Each r As IRow In Rows(target, Nothing)
                Dim k As String = KeyText(r.Value(inField))
                Dim match As IRow = Nothing
                If k Is Nothing OrElse Not byKey.TryGetValue(k, match) Then Continue For
                For Each c As Tuple(Of Integer, Integer) In copied
                    r.Value(c.Item2) = If(match.Value(c.Item1), DBNull.Value)
                Next
                r.Store()
            Next
            Return OutputValue(ArgText(values, 0), TypeOf target Is IFeatureClass)
        End Function

        ' ---- Delete(in_data, data_type) ----

        Function Delete(ByVal values As IVariantArray) As Object
            Dim text As String = ArgText(values, 0)
            SyncLock GPData.Views
                Dim view As ITable = Nothing
                If GPData.Views.TryGetValue(text, view) Then
                    GPData.Views.Remove(text)
                    CType(view, IDataset).Delete()
                    Return New GPBooleanClass() With {.Value = True}
                End If
            End SyncLock
            Dim o As Object = Arg(values, 0)
            Dim ds As IDataset = If(TypeOf o Is IDataset, CType(o, IDataset), GPData.OpenByText(text))
            If ds IsNot Nothing Then
                ds.Delete()
            ElseIf IO.File.Exists(text) Then
                IO.File.Delete(text)
            ElseIf IO.Directory.Exists(text) Then
                IO.Directory.Delete(text, True)
            Else
                Throw New ArgumentException("ERROR 000732: Input Data Element: Dataset " & text & " does not exist or is not supported")
            End If
            Return New GPBooleanClass() With {.Value = True}
        End Function

        ' ---- CreateFeatureDataset(out_dataset_path, out_name, spatial_reference) ----

        Function CreateFeatureDataset(ByVal values As IVariantArray) As Object
            Dim o As Object = Arg(values, 0)
            Dim ws As IWorkspace = If(TypeOf o Is IWorkspace, CType(o, IWorkspace), OpenWorkspace(TextOf(o)))
            Dim name As String = ArgText(values, 1)
            ' Only a spatial reference given as an object is used. Text, or a path to a .prj file,
            ' becomes Nothing here, while the real tool accepts those forms as well.
            Dim sr As ISpatialReference = TryCast(Arg(values, 2), ISpatialReference)
            Dim fds As IFeatureDataset = CType(ws, IFeatureWorkspace).CreateFeatureDataset(name, sr)
            Dim v As New DEFeatureDatasetClass()
            v.SetAsText(ws.PathName & "/" & CType(fds, IDataset).Name)
            Return v
        End Function

        ' ---- CreateFeatureclass(out_path, out_name, geometry_type, template, has_m, has_z, spatial_reference) ----

        Function CreateFeatureclass(ByVal values As IVariantArray) As Object
            Dim location As String = ArgText(values, 0)
            Dim path As String = location.Replace("\"c, "/"c).TrimEnd("/"c) & "/" & ArgText(values, 1)
            Dim type As esriGeometryType
            Select Case ArgText(values, 2).ToUpperInvariant()
                Case "POINT" : type = esriGeometryType.esriGeometryPoint
                Case "MULTIPOINT" : type = esriGeometryType.esriGeometryMultipoint
                Case "POLYLINE" : type = esriGeometryType.esriGeometryPolyline
                Case "MULTIPATCH" : type = esriGeometryType.esriGeometryMultiPatch
                Case Else : type = esriGeometryType.esriGeometryPolygon
            End Select
            Dim fields As New FieldsClass()
            fields.AddField(NewField("OBJECTID", esriFieldType.esriFieldTypeOID))
            Dim shape As IField = NewField("SHAPE", esriFieldType.esriFieldTypeGeometry)
            ' Only the exact word ENABLED turns on M or Z. The real tool's SAME_AS_TEMPLATE
            ' option, which copies the setting from the template class, is treated here as
            ' disabled.
            CType(shape, IFieldEdit).GeometryDef_2 = New GeometryDefClass() With {
                .GeometryType = type,
                .SpatialReference = TryCast(Arg(values, 6), ISpatialReference),
                .HasM = String.Equals(ArgText(values, 4), "ENABLED", StringComparison.OrdinalIgnoreCase),
                .HasZ = String.Equals(ArgText(values, 5), "ENABLED", StringComparison.OrdinalIgnoreCase)}
            fields.AddField(shape)
            If ArgText(values, 3) <> "" Then
                Dim template As IClass = TryCast(DatasetOf(Arg(values, 3)), IClass)
                If template IsNot Nothing Then
                    For i As Integer = 0 To template.Fields.FieldCount - 1
                        Dim f As IField = template.Fields.Field(i)
                        If f.Type = esriFieldType.esriFieldTypeOID OrElse f.Type = esriFieldType.esriFieldTypeGeometry OrElse fields.FindField(f.Name) >= 0 Then Continue For
                        fields.AddField(CopyField(f, f.Name))
                    Next
                End If
            End If
            CreateFeatureClassAt(path, fields, "SHAPE")
            GPData.Outputs(ArgText(values, 1)) = path
            Return OutputValue(path, True)
        End Function

        ' ---- Dissolve(in_features, out_feature_class, dissolve_field) ----

        ''' <summary>One feature per distinct value of the dissolve fields: the union of their
        ''' shapes, with the dissolve fields.</summary>
        Function Dissolve(ByVal values As IVariantArray) As Object
            Dim filter As IQueryFilter = Nothing
            Dim fc As IFeatureClass = TryCast(DatasetOf(Arg(values, 0), filter), IFeatureClass)
            If fc Is Nothing Then Throw New ArgumentException("ERROR 000732: Input Features: " & ArgText(values, 0) & " is not a feature class")
            ' Only the first three values are read, so any statistics fields and multipart or line
            ' options given after them are ignored. Each group's shapes are merged with Union.
            Dim outPath As String = ArgText(values, 1)
            Dim table As ITable = CType(fc, ITable)
            Dim keys As New List(Of Integer)
            For Each n As String In ArgText(values, 2).Split(New Char() {";"c, " "c}, StringSplitOptions.RemoveEmptyEntries)
                Dim i As Integer = FieldIndex(fc.Fields, n)
                If i < 0 Then Throw New ArgumentException("ERROR 000728: Field " & n & " does not exist within table")
                keys.Add(i)
            Next
            Dim shapeIndex As Integer = fc.Fields.FindField(fc.ShapeFieldName)
            Dim fields As New FieldsClass()
            fields.AddField(NewField("OBJECTID", esriFieldType.esriFieldTypeOID))
            fields.AddField(CopyField(fc.Fields.Field(shapeIndex), fc.ShapeFieldName))
            For Each k As Integer In keys
                fields.AddField(CopyField(fc.Fields.Field(k), fc.Fields.Field(k).Name))
            Next
            Dim groups As New Dictionary(Of String, List(Of IRow))
            Dim order As New List(Of String)
            For Each r As IRow In Rows(table, filter)
                Dim key As String = String.Join(ChrW(1), keys.Select(Function(c) If(KeyText(r.Value(c)), ChrW(0))))
                If Not groups.ContainsKey(key) Then groups(key) = New List(Of IRow) : order.Add(key)
                groups(key).Add(r)
            Next
            Dim out As IFeatureClass = CreateFeatureClassAt(outPath, fields, fc.ShapeFieldName)
            InsertRows(CType(out, ITable), order.Select(Function(key)
                                                           Dim group As List(Of IRow) = groups(key)
                                                           Dim shape As IGeometry = Nothing
                                                           For Each r As IRow In group
                                                               Dim g As IGeometry = TryCast(r.Value(shapeIndex), IGeometry)
                                                               If g Is Nothing Then Continue For
                                                               shape = If(shape Is Nothing, g, CType(shape, ITopologicalOperator).Union(g))
                                                           Next
                                                           Dim d As New Dictionary(Of Integer, Object)
                                                           d(1) = shape
                                                           For k As Integer = 0 To keys.Count - 1
                                                               d(k + 2) = group(0).Value(keys(k))
                                                           Next
                                                           Return d
                                                       End Function))
            Return OutputValue(outPath, True)
        End Function

        ' ---- RasterToGeodatabase(in_rasters, out_location) ----

        ''' <summary>Copies each raster's grid file (and its .prj) into the output geodatabase or
        ''' folder; into a raster catalog (a table at the output path) the file goes to the
        ''' catalog's workspace and the catalog gets a row with the raster's Name.</summary>
        Function RasterToGeodatabase(ByVal values As IVariantArray) As Object
            Dim outLocation As String = ArgText(values, 1).Replace("\"c, "/"c).TrimEnd("/"c)
            Dim catalog As ITable = TryCast(GPData.OpenPath(outLocation), ITable)
            Dim folder As String = If(catalog Is Nothing, outLocation, CType(catalog, IDataset).Workspace.PathName)
            If catalog Is Nothing AndAlso Not IO.Directory.Exists(outLocation) Then Throw New ArgumentException("ERROR 000732: Output Geodatabase: Dataset " & outLocation & " does not exist or is not supported")
            For Each r As String In SplitList(ArgText(values, 0))
                Dim file As String = r.Replace("\"c, "/"c)
                ' Only ASCII grid files are handled, found by adding .asc to a path that lacks it.
                ' The real tool converts rasters of any format it supports.
                If Not file.EndsWith(".asc", StringComparison.OrdinalIgnoreCase) Then file &= ".asc"
                If Not IO.File.Exists(file) Then Throw New ArgumentException("ERROR 000732: Input Rasters: Dataset " & r & " does not exist or is not supported")
                Dim target As String = IO.Path.Combine(folder, IO.Path.GetFileName(file))
                If Not String.Equals(IO.Path.GetFullPath(target), IO.Path.GetFullPath(file), StringComparison.Ordinal) Then
                    IO.File.Copy(file, target, True)
                    Dim prj As String = IO.Path.ChangeExtension(file, ".prj")
                    If IO.File.Exists(prj) Then IO.File.Copy(prj, IO.Path.ChangeExtension(target, ".prj"), True)
                End If
                If catalog IsNot Nothing Then
                    Dim nameIndex As Integer = catalog.Fields.FindField("Name")
                    If nameIndex < 0 Then Throw New ArgumentException("ERROR 000728: Field Name does not exist within table")
                    InsertRows(catalog, {New Dictionary(Of Integer, Object) From {{nameIndex, IO.Path.GetFileNameWithoutExtension(file)}}})
                End If
            Next
            Dim v As New DEWorkspaceClass()
            v.SetAsText(outLocation)
            Return v
        End Function

        ' ---- CalculateDefaultGridIndex(in_features) ----

        ''' <summary>The stand-in's data keeps no spatial index: the dataset is checked and left as it is.</summary>
        Function CalculateDefaultGridIndex(ByVal values As IVariantArray) As Object
            Dim text As String = ArgText(values, 0)
            If GPData.OpenByText(text) Is Nothing AndAlso Not IO.Directory.Exists(text) Then Throw New ArgumentException("ERROR 000732: Input Features: " & text & " does not exist")
            ' The result is the input text. The real tool's outputs are the grid index sizes it
            ' computes.
            Return New GPStringClass() With {.Value = text}
        End Function

        ' ---- AssignHydroID(in_layer, overwrite) ----

        ''' <summary>Gives each row without a HydroID (NULL or not above 0) the next HydroID: the
        ''' largest in the class plus one, or 1.</summary>
        Function AssignHydroID(ByVal values As IVariantArray) As Object
            ' The overwrite value (value 1) is never read, so a row that already has a HydroID
            ' above 0 always keeps it. In the real tool, overwrite gives those rows new IDs as
            ' well.
            Dim filter As IQueryFilter = Nothing
            Dim table As ITable = CType(DatasetOf(Arg(values, 0), filter), ITable)
            Dim idx As Integer = table.Fields.FindField("HydroID")
            If idx < 0 Then Throw New ArgumentException("ERROR 000728: Field HydroID does not exist within table")
            Dim all As List(Of IRow) = Rows(table, Nothing)
            Dim nextId As Double = 0
            For Each r As IRow In all
                Dim d As Double
                If AsNumber(r.Value(idx), d) AndAlso d > nextId Then nextId = d
            Next
            For Each r As IRow In Rows(table, filter)
                Dim d As Double
                If AsNumber(r.Value(idx), d) AndAlso d > 0 Then Continue For
                nextId += 1
                r.Value(idx) = CInt(nextId)
                r.Store()
            Next
            Return New GPStringClass() With {.Value = ArgText(values, 0)}
        End Function

    End Module

End Namespace
