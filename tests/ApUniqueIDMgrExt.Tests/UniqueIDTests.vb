Imports System.IO

''' <summary>The unique-ID editor extension with the shipped ApUniqueIDConfig.xml (HYDROID on the
''' field HydroID): while the editor edits a workspace that holds the unique-ID tables, each
''' feature created gets the next ID of its counter in its ID field, written back to the layer's
''' file.</summary>
Public Class UniqueIDTests

    Private ReadOnly m_folder As String = NewFolder()
    Private ReadOnly m_gdb As String
    Private ReadOnly T As String = vbTab

    Public Sub New()
        m_gdb = Path.Combine(m_folder, "hydro.gdb")
        WriteFile(Path.Combine(m_gdb, "Catchment.tab"), "!features polygon",
                  "OBJECTID:oid" & T & "Shape:geometry" & T & "HydroID:integer" & T & "Name:string(20)")
        WriteFile(Path.Combine(m_folder, "Basin.mxd"), "layer hydro.gdb/Catchment")
        OpenDocument(Path.Combine(m_folder, "Basin.mxd"))
    End Sub

    ''' <summary>Starts the editor on the layer (--edit), creates a feature per name (create) and
    ''' ends the session; the host writes the tables back.</summary>
    Private Sub CreateFeatures(ParamArray names As String())
        Host.StartEditing("Catchment")
        Try
            For Each name As String In names
                Host.CreateFeature("Catchment", "POLYGON ((0 0, 10 0, 10 10, 0 10, 0 0))", {"Name=" & name})
            Next
        Finally
            Host.StopEditing()
            ESRI.ArcGIS.StandIn.StandInData.SaveAll()
        End Try
    End Sub

    Private Function Column(ByVal table As String, ByVal field As String) As String()
        Return ReadTable(Path.Combine(m_gdb, table & ".tab")).Select(Function(r) r(field)).ToArray()
    End Function

    <Fact>
    Public Sub NewFeatureGetsTheNextIDOfTheWorkspace()
        Run("ApUtilsNet9.ApCreateIDTable", {"OK"}, "txtWorkspace=" & m_gdb)
        CreateFeatures("A")

        Assert.Equal({"1"}, Column("Catchment", "HydroID"))
        Assert.Equal({"1"}, Column("APUNIQUEID", "LASTID"))
    End Sub

    <Fact>
    Public Sub SecondFeatureGetsTheFollowingID()
        Run("ApUtilsNet9.ApCreateIDTable", {"OK"}, "txtWorkspace=" & m_gdb)
        CreateFeatures("A", "B")

        Assert.Equal({"1", "2"}, Column("Catchment", "HydroID"))
        Assert.Equal({"2"}, Column("APUNIQUEID", "LASTID"))
    End Sub

    <Fact>
    Public Sub LayerKeyTableNamesTheCounterOfTheLayer()
        WriteFile(Path.Combine(m_gdb, "APUNIQUEID.tab"), "OBJECTID:oid" & T & "IDNAME:string(50)" & T & "LASTID:integer",
                  "1" & T & "HYDROID" & T & "10", "2" & T & "CATCHID" & T & "40")
        WriteFile(Path.Combine(m_gdb, "LAYERKEY.tab"), "OBJECTID:oid" & T & "LAYERNAME:string(50)" & T & "IDNAME:string(50)",
                  "1" & T & "Catchment" & T & "CATCHID")
        CreateFeatures("A")

        Assert.Equal({"41"}, Column("Catchment", "HydroID"))
        Assert.Equal({"10", "41"}, Column("APUNIQUEID", "LASTID"))
    End Sub

    ''' <summary>Settings whose DBConn / DBFactory name another workspace: its layer-key and
    ''' counter tables give the IDs, and its counter advances.</summary>
    <Fact>
    Public Sub SettingsNamingADatabaseTakeTheIDsFromIt()
        Dim ids As String = Path.Combine(m_folder, "ids.gdb")
        WriteFile(Path.Combine(ids, "APUNIQUEID.tab"), "OBJECTID:oid" & T & "IDNAME:string(50)" & T & "LASTID:integer",
                  "1" & T & "CATCHID" & T & "40")
        WriteFile(Path.Combine(ids, "LAYERKEY.tab"), "OBJECTID:oid" & T & "LAYERNAME:string(50)" & T & "IDNAME:string(50)",
                  "1" & T & "Catchment" & T & "CATCHID")
        Dim settings As String = Path.Combine(Path.GetDirectoryName(GetType(ApUniqueIDMgr.ApUIDGen).Assembly.Location), ApUniqueIDMgr.ApUIDGen.DefaultConfigFile)
        Dim shipped As String = File.ReadAllText(settings)
        WriteFile(settings, "<UniqueIDs DBConn=""DATABASE=" & ids & """ DBFactory=""esriDataSourcesGDB.FileGDBWorkspaceFactory"">",
                  "<UniqueID IDName=""HYDROID"" FieldName=""HydroID"" />", "</UniqueIDs>")
        Try
            CreateFeatures("A", "B")
        Finally
            File.WriteAllText(settings, shipped)
        End Try

        Assert.Equal({"41", "42"}, Column("Catchment", "HydroID"))
        Assert.Equal({"42"}, ReadTable(Path.Combine(ids, "APUNIQUEID.tab")).Select(Function(r) r("LASTID")).ToArray())
    End Sub

    <Fact>
    Public Sub WithoutTheTablesTheFeatureGetsNoID()
        CreateFeatures("A")

        Assert.Equal({"A"}, Column("Catchment", "Name"))
        Assert.Equal({""}, Column("Catchment", "HydroID"))
    End Sub

End Class
