Imports System.IO
Imports Npgsql

''' <summary>
''' A test that needs the PostgreSQL server the setting MiviBex/ConnectionString of
''' ArcHydroTools.xml names (CI starts one on this machine); skipped when none answers.
''' </summary>
Public Class PostgresFactAttribute
    Inherits FactAttribute

    Public Sub New()
        Try
            Using c As New NpgsqlConnection(StudyAreaIntersectTests.ServerConnection() & ";Timeout=3")
                c.Open()
            End Using
        Catch ex As Exception
            Skip = "no PostgreSQL server answers at " & StudyAreaIntersectTests.ServerConnection() & " (" & ex.Message & ")"
        End Try
    End Sub
End Class

''' <summary>
''' Intersect Study Area run from the host: the selected StudyArea polygons over a 3 x 3 ModelGrid,
''' the SQL templates from the schema database the setting names (written by the test), the rows
''' in StudyArea_INT of the PostgreSQL database the connection string names.
''' </summary>
Public Class StudyAreaIntersectTests

    ''' <summary>The Npgsql form of the OLE DB connection string of the setting.</summary>
    Friend Shared Function ServerConnection() As String
        Dim xml = XDocument.Load(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ArcHydroTools.xml"))
        Dim setting As String = xml.Descendants("ApFunction").First(Function(f) f.Attribute("Name").Value = "MiviBex").Element("ConnectionString").Value
        Dim keys As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
            {"Data Source", "Host"}, {"Port", "Port"}, {"Initial Catalog", "Database"}, {"User ID", "Username"}, {"Password", "Password"}}
        Dim parts As New List(Of String)
        For Each part As String In setting.Split(";"c)
            Dim kv = part.Split("="c)
            If kv.Length = 2 AndAlso keys.ContainsKey(kv(0).Trim()) Then parts.Add(keys(kv(0).Trim()) & "=" & kv(1).Trim())
        Next
        Return String.Join(";", parts)
    End Function

    Private Shared Function Box(ByVal x0 As Double, ByVal y0 As Double, ByVal x1 As Double, ByVal y1 As Double) As String
        Return String.Format(Globalization.CultureInfo.InvariantCulture, "POLYGON (({0} {1}, {0} {3}, {2} {3}, {2} {1}, {0} {1}))", x0, y0, x1, y1)
    End Function

    ''' <summary>A 3 x 3 grid of 10 m cells (Cell_ID 1 to 9 row by row from the lower left), study
    ''' areas A (5..25, over all nine cells), B (22..28, inside cell 9) and C (inside cell 7), the
    ''' schema database with the SQL templates, and the document. The table is dropped first.</summary>
    Private Shared Function WriteData(Optional ByVal insertSql As String = "INSERT INTO TableName (Cell_Num, Area_Num, Fraction) VALUES (CellID, AreaID, AreaFraction)") As String
        Dim folder As String = NewFolder("mivibex")
        Dim grid As New List(Of String) From {"!features polygon", "OBJECTID:oid|Shape:geometry|Cell_ID:integer"}
        For j As Integer = 0 To 2
            For i As Integer = 0 To 2
                Dim id As Integer = j * 3 + i + 1
                grid.Add(id & "|" & Box(i * 10, j * 10, i * 10 + 10, j * 10 + 10) & "|" & id)
            Next
        Next
        WriteFile(folder, "Model.gdb/ModelGrid.tab", grid.ToArray())
        WriteFile(folder, "Model.gdb/StudyArea.tab",
                  "!features polygon",
                  "OBJECTID:oid|Shape:geometry|Name:string(10)",
                  "1|" & Box(5, 5, 25, 25) & "|A",
                  "2|" & Box(22, 22, 28, 28) & "|B",
                  "3|" & Box(1, 21, 4, 24) & "|C")
        WriteFile(folder, "MiviBexSchema.mdb/EPASQLString.tab",
                  "!table",
                  "OBJECTID:oid|QueryName:string(50)|SQLString:string(255)",
                  "1|CreateAreaIntersect|CREATE TABLE IntTable (Cell_Num integer, Area_Num integer, Fraction double precision)",
                  "2|CheckCellIDAreaID|SELECT COUNT(*) FROM TableName WHERE Cell_Num = CellID AND Area_Num = AreaID",
                  "3|InsertAreaInt|" & insertSql)
        WriteFile(folder, "study.mxd", "layer Model.gdb/StudyArea", "layer Model.gdb/ModelGrid")
        Using c As New NpgsqlConnection(ServerConnection())
            c.Open()
            Using cmd As New NpgsqlCommand("DROP TABLE IF EXISTS StudyArea_INT", c)
                cmd.ExecuteNonQuery()
            End Using
        End Using
        Return folder
    End Function

    ''' <summary>The rows of StudyArea_INT as "area cell fraction", fractions to 4 places.</summary>
    Private Shared Function IntersectRows() As List(Of String)
        Dim rows As New List(Of String)
        Using c As New NpgsqlConnection(ServerConnection())
            c.Open()
            Using cmd As New NpgsqlCommand("SELECT Area_Num, Cell_Num, Fraction FROM StudyArea_INT ORDER BY Area_Num, Cell_Num", c)
                Using r = cmd.ExecuteReader()
                    While r.Read()
                        rows.Add(String.Format(Globalization.CultureInfo.InvariantCulture, "{0} {1} {2:0.####}", r.GetInt32(0), r.GetInt32(1), r.GetDouble(2)))
                    End While
                End Using
            End Using
        End Using
        Return rows
    End Function

    <PostgresFact>
    Public Sub SelectedStudyAreasGetOneRowPerCrossedCellWithItsFraction()
        Dim folder As String = WriteData()
        Dim expected = {"1 1 0.25", "1 2 0.5", "1 3 0.25", "1 4 0.5", "1 5 1", "1 6 0.5", "1 7 0.25", "1 8 0.5", "1 9 0.25", "2 9 0.36"}
        ' a second run finds each cell and area there and adds no row
        For runs As Integer = 1 To 2
            Dim result = Run(folder, "--doc", "study.mxd", "--select", "StudyArea", "Name IN ('A', 'B')", "--answer", "OK",
                             "run", "MiviBex.StudyAreaIntersect")
            Assert.True(result.Code = 0, result.Output)
            Assert.Contains("Intersect Study Area operation successfully completed.", result.Output)
            Assert.Equal(expected, IntersectRows().ToArray())
        Next
    End Sub

    <PostgresFact>
    Public Sub AnInsertThatFailsEndsTheRunWithItsError()
        Dim folder As String = WriteData("INSERT INTO TableName (Cell_Num, Area_Num, Share) VALUES (CellID, AreaID, AreaFraction)")
        Dim result = Run(folder, "--doc", "study.mxd", "--select", "StudyArea", "Name = 'B'", "--answer", "OK", "run", "MiviBex.StudyAreaIntersect")
        Assert.True(result.Code = 0, result.Output)
        Assert.DoesNotContain("successfully completed", result.Output)
        Assert.Contains("share", result.Output)
        Assert.Empty(IntersectRows())
    End Sub

    <PostgresFact>
    Public Sub EmptyStudyAreaSelectionInsertsNothingAndSaysSo()
        Dim folder As String = WriteData()
        Dim result = Run(folder, "--doc", "study.mxd", "--answer", "OK", "run", "MiviBex.StudyAreaIntersect")
        Assert.True(result.Code = 0, result.Output)
        Assert.Contains("There are no selected features in the layer StudyArea.", result.Output)
        Assert.Empty(IntersectRows())
    End Sub

End Class
