Imports System.IO

''' <summary>Configure Function Parameters: the configuration picked on the form is copied into
''' the application's functions and/or the current map's, in the manager's document.</summary>
Public Class FunctionConfigTests

    ''' <summary>
    ''' Paths in the manager's document: the application's functions, the functions of the Basin map
    ''' (named after Basin.mxd), and the group of stored configurations with its ActiveNode.
    ''' </summary>
    Private Const Functions As String = "ROOT/HydroConfig/ApSettings/ApFunctions"
    Private Const MapFunctions As String = "ROOT/HydroConfig/MapViews/Basin/ApSettings/ApFunctions"
    Private Const Group As String = "ROOT/HydroConfig/ApSettings/ApFunctionConfigs"

    Public Sub New()
        Dim folder As String = NewFolder()
        WriteFile(Path.Combine(folder, "Basin.mxd"), "# a map without layers")
        OpenDocument(Path.Combine(folder, "Basin.mxd"))
        ' Reload undoes earlier tests' in-memory changes, so the shipped values checked by
        ' NoAtTheConfirmationCopiesNothing hold.
        ConfigDocument.Reload()
    End Sub

    <Fact>
    Public Sub ChosenConfigurationIsCopiedToApplicationAndMap()
        ' OK accepts the form with the filled choices, and Yes answers the copy confirmation.
        Dim seen As List(Of String) = Run("ApUtilsNet9.ApNFunctionConfig", {"OK", "Yes"}, "cboConfigs=Streams", "cboLevels=Both Application and Map")

        ' The confirmation names each function to be copied, numbered from 1.
        Assert.Contains(seen, Function(d) d.Contains("Confirm to copy") AndAlso d.Contains("1. ExportToExcel"))
        ' The copied function replaces the existing ExportToExcel entry instead of adding a second
        ' one.
        Assert.Equal(1, ConfigDocument.Node(Functions).selectNodes("ApFunction[@Name='ExportToExcel']").length)
        Assert.Equal("Stream", ConfigDocument.Attribute(Functions & "/ApFunction[@Name='ExportToExcel']/Layers/Layer", "Name"))
        Assert.Equal("1", ConfigDocument.Text(Functions & "/ApFunction[@Name='ExportToExcel']/FLDASROW"))
        Assert.Equal("Stream", ConfigDocument.Attribute(MapFunctions & "/ApFunction[@Name='ExportToExcel']/Layers/Layer", "Name"))
        ' The group's ActiveNode and its datasets' ActiveNode record which configuration was last
        ' applied.
        Assert.Equal("DFHARBB-Application", ConfigDocument.Attribute(Group, "ActiveNode"))
        Assert.Equal("Streams", ConfigDocument.Attribute(Group & "/ApFunctionConfig[@Name='DFHARBB-Application']/ApFunctionDatasets", "ActiveNode"))
    End Sub

    <Fact>
    Public Sub NoAtTheConfirmationCopiesNothing()
        Run("ApUtilsNet9.ApNFunctionConfig", {"OK", "No"}, "cboConfigs=Streams", "cboLevels=Both Application and Map")

        ' With No, the shipped values stay: the Catchment layer, no map functions and an empty
        ' ActiveNode.
        Assert.Equal("Catchment", ConfigDocument.Attribute(Functions & "/ApFunction[@Name='ExportToExcel']/Layers/Layer", "Name"))
        Assert.Null(ConfigDocument.Node(MapFunctions & "/ApFunction"))
        Assert.Equal("", ConfigDocument.Attribute(Group, "ActiveNode"))
    End Sub

End Class
