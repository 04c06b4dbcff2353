Imports System.IO

''' <summary>CreateIDTable: the workspace named in the browse dialog gets the unique-ID tables.</summary>
Public Class CreateIDTableTests

    Private ReadOnly m_folder As String = NewFolder()
    Private ReadOnly m_gdb As String

    Public Sub New()
        m_gdb = Path.Combine(m_folder, "hydro.gdb")
        WriteFile(Path.Combine(m_gdb, "Catchment.tab"), "!features polygon", "OBJECTID:oid" & vbTab & "Shape:geometry" & vbTab & "HydroID:integer")
        WriteFile(Path.Combine(m_folder, "Basin.mxd"), "layer hydro.gdb/Catchment")
        OpenDocument(Path.Combine(m_folder, "Basin.mxd"))
        ' Reload puts the shipped configuration back into the shared manager, so in-memory changes
        ' made by an earlier test do not carry over.
        ConfigDocument.Reload()
    End Sub

    <Fact>
    Public Sub BrowsedWorkspaceGetsTheUniqueIDTables()
        Run("ApUtilsNet9.ApCreateIDTable", {"OK"}, "txtWorkspace=" & m_gdb)
        ' SaveAll writes the host's in-memory tables out to their .tab files, which ReadTable then
        ' reads.
        ESRI.ArcGIS.StandIn.StandInData.SaveAll()

        Dim counters As List(Of Dictionary(Of String, String)) = ReadTable(Path.Combine(m_gdb, "APUNIQUEID.tab"))
        Assert.Single(counters)
        Assert.Equal("HYDROID", counters(0)("IDNAME"))
        ' A new counter starts at LASTID 0, so the first feature created in the workspace gets ID
        ' 1, as NewFeatureGetsTheNextIDOfTheWorkspace expects.
        Assert.Equal("0", counters(0)("LASTID"))
        Assert.Empty(ReadTable(Path.Combine(m_gdb, "LAYERKEY.tab")))
        ' LAYERKEY has no rows but still has its field header, which is the first line not
        ' starting with "!".
        Assert.StartsWith("OBJECTID:oid" & vbTab & "LAYERNAME:string", File.ReadAllLines(Path.Combine(m_gdb, "LAYERKEY.tab")).First(Function(l) Not l.StartsWith("!")))
    End Sub

    <Fact>
    Public Sub CancelledBrowseCreatesNothing()
        Run("ApUtilsNet9.ApCreateIDTable", {"Cancel"}, "txtWorkspace=" & m_gdb)
        ESRI.ArcGIS.StandIn.StandInData.SaveAll()

        ' Cancel at the browse dialog ends the command before any table is made, so neither file
        ' exists even after SaveAll.
        Assert.False(File.Exists(Path.Combine(m_gdb, "APUNIQUEID.tab")))
        Assert.False(File.Exists(Path.Combine(m_gdb, "LAYERKEY.tab")))
    End Sub

End Class
