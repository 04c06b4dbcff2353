Imports System.IO

''' <summary>
''' The HEP tools run from the host on a geodatabase, a DEM and a document the test writes: the
''' type chosen in the HEP list, points placed by clicks with their DEM elevation, and the bridge
''' sub-element finished or cancelled from the right-click menu.
''' </summary>
Public Class HEPTests

    Private Const Doc As String = "hep.mxd"
    Private Const ExistingPoint As String = "1|POINT (1300 2300)|J200|4|WC|1|99|"

    ''' <summary>A junction J100 to select, the HEP point class with its subtypes and domains
    ''' (one point already there, a weir unless given), the bridge deck sub-element table and a 2 x 2 DEM.</summary>
    Private Shared Function WriteData(Optional ByVal existing As String = ExistingPoint) As String
        Dim folder As String = NewFolder("hep")
        WriteFile(folder, "Hydro.gdb/HydroJunction.tab",
                  "!features point",
                  "OBJECTID:oid|Shape:geometry|HYDROID:integer|HYDROCODE:string(20)",
                  "1|POINT (1200 2200)|301|J100",
                  "2|POINT (1300 2300)|302|J200")
        WriteFile(folder, "Hydro.gdb/HYDRAULIC_ELEMENT_POINT.tab",
                  "!features point",
                  "!domain BridgeDeckPoints coded string TD=Top of Deck;LC=Low Chord",
                  "!domain WeirPoints coded string WC=Weir Crest",
                  "!subtypes SUBELEMENT_TYPE default=1 1=BRIDGE DECK;4=WEIR",
                  "!fielddomain POINT_TYPE_DESC BridgeDeckPoints 1",
                  "!fielddomain POINT_TYPE_DESC WeirPoints 4",
                  "OBJECTID:oid|Shape:geometry|HYDROCODE:string(20)|SUBELEMENT_TYPE:integer|POINT_TYPE_DESC:string(20)|SUBELEMENT_INDEX_CNT:integer|ELEMENTZ:double|SUBELEMENTID:integer",
                  existing)
        WriteFile(folder, "Hydro.gdb/BRIDGE_DECK.tab",
                  "!table",
                  "!domain DeckTypes coded string CON=Concrete;STL=Steel",
                  "!fielddomain DECK_TYPE DeckTypes",
                  "OBJECTID:oid|HYDROID:integer|HYDROCODE:string(20)|SUBELEMENT_INDEX_CNT:integer|DECK_TYPE:string(10)")
        WriteFile(folder, "RawDEM.asc",
                  "ncols 2", "nrows 2", "xllcorner 1000", "yllcorner 2000", "cellsize 50", "NODATA_value -9999",
                  "101.5 102.5",
                  "103.5 104.5")
        WriteFile(folder, Doc,
                  "layer Hydro.gdb/HydroJunction",
                  "layer Hydro.gdb/HYDRAULIC_ELEMENT_POINT",
                  "layer RawDEM.asc")
        Return folder
    End Function

    Private Shared Function Points(ByVal folder As String) As List(Of Dictionary(Of String, String))
        Return ReadRows(Path.Combine(folder, "Hydro.gdb", "HYDRAULIC_ELEMENT_POINT.tab"))
    End Function

    ''' <summary>The bridge deck run: the HEP list's OK, then OK in the dialog of each point and of
    ''' the sub-element, and the given popup choice on the right click.</summary>
    Private Shared Function RunBridgeDeck(ByVal folder As String, ByVal popupChoice As String) As (Code As Integer, Output As String)
        Return Run(folder, "--doc", Doc, "--select", "HydroJunction", "HYDROCODE = 'J100'",
                   "--fill", "cboHEP=BRIDGE DECK",
                   "--answer", "OK", "--answer", "OK", "--answer", "OK", "--answer", "OK",
                   "--popup", popupChoice,
                   "run", "LANVANEX.CreateHEPBridge", "1025", "2075", "--click", "1075", "2025", "--right-click", "1060", "2060")
    End Function

    <Fact>
    Public Sub BridgeDeckOfTwoClicksFinishedMakesTwoPointsAndTheirSubElement()
        Dim folder As String = WriteData()
        Dim result = RunBridgeDeck(folder, "Finish")
        Assert.True(result.Code = 0, result.Output)

        Dim deck = ReadRows(Path.Combine(folder, "Hydro.gdb", "BRIDGE_DECK.tab"))
        Assert.True(deck.Count = 1, result.Output)
        Dim hydroID As String = deck(0)("HYDROID")
        Assert.NotEqual("", hydroID)
        Assert.Equal("J100", deck(0)("HYDROCODE"))
        Assert.Equal("1", deck(0)("SUBELEMENT_INDEX_CNT"))
        Assert.Equal("CON", deck(0)("DECK_TYPE"))

        Dim added = Points(folder).Skip(1).ToList()
        Assert.Equal(2, added.Count)
        Assert.Equal({"101.5", "104.5"}, added.Select(Function(p) p("ELEMENTZ")).ToArray())
        For Each p In added
            Assert.Equal("J100", p("HYDROCODE"))
            Assert.Equal("1", p("SUBELEMENT_TYPE"))
            Assert.Equal("TD", p("POINT_TYPE_DESC"))
            Assert.Equal("1", p("SUBELEMENT_INDEX_CNT"))
            Assert.Equal(hydroID, p("SUBELEMENTID"))
        Next
    End Sub

    <Fact>
    Public Sub BridgeDeckAfterADeckPointWithoutIndexCountIsFinishedWithoutAQueryError()
        ' The junction's highest index count is null, so the new points and their sub-element have none.
        Dim folder As String = WriteData("1|POINT (1300 2300)|J100|1|TD||99|")
        Dim result = RunBridgeDeck(folder, "Finish")
        Assert.True(result.Code = 0, result.Output)
        Assert.DoesNotContain("invalid SQL", result.Output)

        Dim deck = ReadRows(Path.Combine(folder, "Hydro.gdb", "BRIDGE_DECK.tab"))
        Assert.True(deck.Count = 1, result.Output)
        Assert.Equal("", deck(0)("SUBELEMENT_INDEX_CNT"))
        Assert.Equal(3, Points(folder).Count)
    End Sub

    <Fact>
    Public Sub BridgeDeckCancelledLeavesTheLayerAsItWas()
        Dim folder As String = WriteData()
        Dim result = RunBridgeDeck(folder, "Cancel")
        Assert.True(result.Code = 0, result.Output)

        Dim rows = Points(folder)
        Assert.True(rows.Count = 1, result.Output)
        Assert.Equal(ExistingPoint.Split("|"c), {"OBJECTID", "Shape", "HYDROCODE", "SUBELEMENT_TYPE", "POINT_TYPE_DESC", "SUBELEMENT_INDEX_CNT", "ELEMENTZ", "SUBELEMENTID"}.Select(Function(f) rows(0)(f)).ToArray())
        Assert.Empty(ReadRows(Path.Combine(folder, "Hydro.gdb", "BRIDGE_DECK.tab")))
    End Sub

    <Fact>
    Public Sub TypeOtherThanBridgeHandsOverToCreateHEPWhoseClickMakesOnePoint()
        Dim folder As String = WriteData()
        Dim result = Run(folder, "--doc", Doc, "--select", "HydroJunction", "HYDROCODE = 'J100'",
                         "--fill", "cboHEP=WEIR", "--answer", "OK", "--answer", "OK",
                         "run", "LANVANEX.CreateHEPBridge", "1075", "2025")
        Assert.True(result.Code = 0, result.Output)

        Dim added = Points(folder).Skip(1).ToList()
        Assert.True(added.Count = 1, result.Output)
        Assert.Equal("J100", added(0)("HYDROCODE"))
        Assert.Equal("4", added(0)("SUBELEMENT_TYPE"))
        Assert.Equal("WC", added(0)("POINT_TYPE_DESC"))
        Assert.Equal("104.5", added(0)("ELEMENTZ"))
        Assert.Equal("", added(0)("SUBELEMENTID"))
    End Sub

End Class
