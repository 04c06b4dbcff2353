' Stand-in plumbing, not part of the host's libraries: rasters as ESRI ASCII grid files (.asc),
' opened and written for every workspace that holds them.
Imports System.Globalization
Imports System.IO
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geodatabase

Namespace ESRI.ArcGIS.StandIn

    Public Module RasterFiles

        ' One dataset per file for the whole run: every opener of the same path sees the same cells.
        Private ReadOnly s_datasets As New Dictionary(Of String, RasterDataset)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>The raster dataset of an ASCII grid file (full path, with or without .asc).</summary>
        Public Function Open(ByVal path As String) As IRasterDataset
            ' The path as the workspaces write it, each part spelled as on disk.
            Dim file As String = StandInWorkspace.NormalizePath(path)
            If Not file.EndsWith(".asc", StringComparison.OrdinalIgnoreCase) Then file = StandInWorkspace.NormalizePath(file & ".asc")
            SyncLock s_datasets
                Dim ds As RasterDataset = Nothing
                If s_datasets.TryGetValue(file, ds) AndAlso IO.File.Exists(file) Then Return ds
                If Not IO.File.Exists(file) Then
                    Throw New Runtime.InteropServices.COMException("The raster dataset " & path & " does not exist.")
                End If
                ds = Read(file)
                s_datasets(file) = ds
                Return ds
            End SyncLock
        End Function

        ''' <summary>The names of the rasters (without .asc) in a workspace folder.</summary>
        Public Function Names(ByVal folder As String) As IList(Of String)
            Dim dir As String = StandInWorkspace.NormalizePath(folder)
            If Not Directory.Exists(dir) Then Return New List(Of String)
            Return (From f In Directory.GetFiles(dir)
                    Where f.EndsWith(".asc", StringComparison.OrdinalIgnoreCase)
                    Order By f
                    Select IO.Path.GetFileNameWithoutExtension(f)).ToList()
        End Function

        ''' <summary>Reads a grid: the header (ncols, nrows, xllcorner / xllcenter, yllcorner /
        ''' yllcenter, cellsize, NODATA_value), then the cells, top row first.</summary>
        Private Function Read(ByVal file As String) As RasterDataset
            Dim header As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            Dim tokens As New List(Of String)
            For Each line As String In IO.File.ReadLines(file)
                Dim parts As String() = line.Split(New Char() {" "c, ChrW(9)}, StringSplitOptions.RemoveEmptyEntries)
                If parts.Length = 0 Then Continue For
                If tokens.Count = 0 AndAlso Char.IsLetter(parts(0)(0)) Then
                    If parts.Length > 1 Then header(parts(0)) = parts(1)
                Else
                    tokens.AddRange(parts)
                End If
            Next
            Dim num = Function(key As String) Double.Parse(header(key), CultureInfo.InvariantCulture)
            For Each key As String In {"ncols", "nrows", "cellsize"}
                If Not header.ContainsKey(key) Then Throw New InvalidDataException(file & ": no " & key & " in the header.")
            Next
            Dim cols As Integer = CInt(num("ncols"))
            Dim rows As Integer = CInt(num("nrows"))
            Dim cell As Double = num("cellsize")
            Dim xMin As Double = If(header.ContainsKey("xllcenter"), num("xllcenter") - cell / 2, If(header.ContainsKey("xllcorner"), num("xllcorner"), 0))
            Dim yMin As Double = If(header.ContainsKey("yllcenter"), num("yllcenter") - cell / 2, If(header.ContainsKey("yllcorner"), num("yllcorner"), 0))
            If tokens.Count < rows * cols Then
                Throw New InvalidDataException(file & ": " & tokens.Count & " cells for " & rows & " rows of " & cols & ".")
            End If
            Dim values(rows - 1, cols - 1) As Double
            Dim isFloat As Boolean = False
            For i As Integer = 0 To rows * cols - 1
                Dim t As String = tokens(i)
                If t.IndexOfAny(New Char() {"."c, "e"c, "E"c}) >= 0 Then isFloat = True
                values(i \ cols, i Mod cols) = Double.Parse(t, CultureInfo.InvariantCulture)
            Next
            Dim noData As Double = -9999
            If header.ContainsKey("nodata_value") Then
                noData = num("nodata_value")
                If header("nodata_value").IndexOfAny(New Char() {"."c, "e"c, "E"c}) >= 0 Then isFloat = True
            End If
            ' The .prj: a projection file's text, or a name and linear unit as a .tab file's
            ' !spatialreference gives them; unknown without one.
            Dim prj As String = IO.Path.ChangeExtension(file, ".prj")
            Dim sr As Geometry.ISpatialReference = Geometry.SpatialReferences.Create("")
            If IO.File.Exists(prj) Then
                Dim text As String = IO.File.ReadAllText(prj).Trim()
                If text.StartsWith("PROJCS", StringComparison.OrdinalIgnoreCase) OrElse text.StartsWith("GEOGCS", StringComparison.OrdinalIgnoreCase) Then
                    sr = New Geometry.SpatialReferenceEnvironmentClass().CreateESRISpatialReferenceFromPRJFile(prj)
                ElseIf text <> "" Then
                    Dim w As String() = text.Split(New Char() {" "c, ChrW(9), ChrW(13), ChrW(10)}, StringSplitOptions.RemoveEmptyEntries)
                    sr = Geometry.SpatialReferences.Create(w(0), If(w.Length > 1, w(1), Nothing))
                End If
            End If
            Return New RasterDataset(file, values, xMin, yMin, cell, noData,
                                     If(isFloat, rstPixelType.PT_FLOAT, rstPixelType.PT_LONG), sr)
        End Function

        ''' <summary>The workspace of the folder that holds a raster file (the same object as every
        ''' other opener of the folder has).</summary>
        Friend Function WorkspaceOf(ByVal file As String) As IWorkspace
            Return StandInWorkspace.Open(IO.Path.GetDirectoryName(file))
        End Function

        ''' <summary>Drops a deleted raster's files and its cached dataset.</summary>
        Friend Sub Delete(ByVal file As String)
            SyncLock s_datasets
                s_datasets.Remove(file)
            End SyncLock
            IO.File.Delete(file)
            IO.File.Delete(IO.Path.ChangeExtension(file, ".prj"))
        End Sub

    End Module

End Namespace
