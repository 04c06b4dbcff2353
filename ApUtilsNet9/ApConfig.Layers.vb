Imports System.Runtime.InteropServices
Imports System.Runtime.Serialization.Formatters.Soap
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Utility
Imports ESRI.ArcGIS.GeoAnalyst

Imports System.IO
Imports System.Data.OleDb
Imports ESRI.ArcGIS.SpatialAnalyst

Partial Public Class ApConfig
    Inherits ApConfigG

    ''' <summary>
    ''' Do a case-insensitive lookup of the name in the given code/value domain, and return the corresponding code
    ''' </summary>
    ''' <param name="pDomain"></param>
    ''' <param name="sCodeName"></param>
    ''' <returns>CodeValue as a string.  If not found, returns the code name.</returns>
    ''' <remarks></remarks>
    ''' 
    Public Shared Function GetDomainValue(ByVal pDomain As IDomain, ByVal sCodeName As String) As String
        Dim start As Long = DateTime.Now.Ticks
        Dim i As Integer
        Dim pCVDomain As ESRI.ArcGIS.Geodatabase.ICodedValueDomain

        Try

            ' Defaults to the input. A name with no match, or a domain that is not coded-value
            ' (for example a range domain), returns the name unchanged.
            GetDomainValue = sCodeName
            ' Both sides are trimmed and uppercased, so " flow " matches "Flow".
            Dim sTrimCodeName As String = Trim(UCase(sCodeName))

            If (pDomain.Type = esriDomainType.esriDTCodedValue) Then
                pCVDomain = pDomain
                For i = 0 To pCVDomain.CodeCount - 1
                    If sTrimCodeName = Trim(UCase(pCVDomain.Name(i))) Then
                        ' The code may be numeric or text, and it is returned as its string form.
                        GetDomainValue = CStr(pCVDomain.Value(i))
                        ' Only the first matching name is used if the domain repeats a name.
                        Exit For
                    End If
                Next
            End If

        Catch ex As Exception
            ' Any failure, including a null domain, also returns the input unchanged.
            GetDomainValue = sCodeName
        End Try
    End Function

    ''' <summary>
    ''' Do a case-insensitive lookup of the code/value, and return the corresponding code name
    ''' </summary>
    ''' <param name="pDomain"></param>
    ''' <param name="sCodeValue"></param>
    ''' <returns>code name</returns>
    ''' <remarks></remarks>
    ''' 
    Public Shared Function GetDomainName(ByVal pDomain As IDomain, ByVal sCodeValue As String) As String
        Dim start As Long = DateTime.Now.Ticks
        Dim i As Integer
        Dim pCVDomain As ESRI.ArcGIS.Geodatabase.ICodedValueDomain

        Try

            ' Defaults to the input, so an unknown code or a non-coded domain returns the value
            ' unchanged.
            GetDomainName = sCodeValue
            Dim sTrimCodeValue As String = Trim(UCase(sCodeValue))

            If (pDomain.Type = esriDomainType.esriDTCodedValue) Then
                pCVDomain = pDomain
                For i = 0 To pCVDomain.CodeCount - 1
                    ' The comparison is textual, so a numeric code 5 matches "5" but not "05".
                    If sTrimCodeValue = Trim(UCase(pCVDomain.Value(i))) Then
                        GetDomainName = pCVDomain.Name(i)
                        Exit For
                    End If
                Next
            End If

        Catch ex As Exception
            GetDomainName = sCodeValue
        End Try
    End Function

    ''' <summary>
    ''' Provide a named list of the code/value pairs in the given codedvaluedomain.
    ''' </summary>
    ''' <param name="pCVDomain"></param>
    ''' <returns>Hash table of codename/code as keys/values</returns>
    ''' <remarks></remarks>
    ''' 
    Public Shared Function CodedValueDomain2Hashtable(ByVal pCVDomain As ICodedValueDomain, Optional ByRef Names As String() = Nothing, Optional ByRef Keys As String() = Nothing) As Hashtable

        Try
            ' The table is created before the domain is read. A failure such as a null domain
            ' therefore returns an empty or partly filled table rather than Nothing.
            CodedValueDomain2Hashtable = New Hashtable
            Dim iCount As Integer = pCVDomain.CodeCount
            ' Names and Keys are filled only when the caller passes an array. Its length does not
            ' matter because it is resized to CodeCount, and an empty domain yields an empty
            ' array.
            If Not (Names Is Nothing) Then ReDim Names(iCount - 1)
            If Not (Keys Is Nothing) Then ReDim Keys(iCount - 1)
            Dim sKey As String
            Dim sValue As String
            For iCounter As Integer = 0 To (iCount - 1)
                ' Keys in the table are the code values and the entries are the code names.
                sKey = pCVDomain.Value(iCounter)
                sValue = pCVDomain.Name(iCounter)
                If Not (Names Is Nothing) Then Names(iCounter) = sValue
                If Not (Keys Is Nothing) Then Keys(iCounter) = sKey
                ApConfigBasic.HashtableAddValue(CodedValueDomain2Hashtable, sKey, sValue, False)
            Next

        Catch ex As Exception

        End Try
    End Function


    ''' <summary>
    ''' Serialize an object to a file
    ''' ArcGIS object will serialize to the mxt or mxd file.  Any object that implements ISerializableObject can serialize.
    ''' </summary>
    ''' <param name="obj">object to serialize</param>
    ''' <param name="file">file to serialize to</param>
    ''' <param name="binGeometry">Whether or not to set a flag to binarize the geometry</param>
    ''' <returns>true for success, false for failure</returns>
    Public Shared Function SerializeObject(ByVal obj As Object, ByVal file As System.String, Optional ByVal binGeometry As Boolean = False) As Boolean
        Dim bSerializeObjectReturn As Boolean = False

        Try
            Dim xmlWriter As IXMLWriter
            xmlWriter = New XMLWriter
            Dim xmlStream As IXMLStream
            xmlStream = New XMLStream
            ' The writer must be bound to the stream before WriteObject, or nothing reaches the
            ' stream.
            xmlWriter.WriteTo(xmlStream)

            Dim xmlFlags As IXMLFlags
            ' Unless binGeometry is set, the flags stay Nothing and the serializer's default flags
            ' apply.
            If (binGeometry = True) Then
                xmlFlags = New XMLFlags
                xmlFlags.SetFlag("XMLBinary", True)
            End If

            Dim xmlSerializer As IXMLSerializer
            xmlSerializer = New XMLSerializer
            xmlSerializer.WriteObject(xmlWriter, Nothing, xmlFlags, "", "", obj)

            ' The old file is deleted only after serialization succeeded, so a failure while
            ' writing to the stream leaves any existing file untouched.
            If System.IO.File.Exists(file) Then System.IO.File.Delete(file)
            xmlStream.SaveToFile(file)

            bSerializeObjectReturn = True
        Catch ex As Exception
            ' Failure gives no message, only False.
            bSerializeObjectReturn = False
        End Try

        Return bSerializeObjectReturn
    End Function

    ''' <summary>
    ''' Serialize an ESRI obj to XML
    ''' </summary>
    ''' <param name="obj">an IXMLSerialize object (IGpMessages, etc)</param>
    ''' <returns>XML string</returns>
    Public Shared Function SerializeObject(ByVal obj As Object, Optional ByVal binGeometry As Boolean = False) As String
        Dim sXML As String
        Try

            Dim xmlWriter As IXMLWriter
            xmlWriter = New XMLWriter
            Dim xmlStream As IXMLStream
            xmlStream = New XMLStream
            xmlWriter.WriteTo(xmlStream)

            Dim xmlFlags As IXMLFlags
            If (binGeometry = True) Then
                xmlFlags = New XMLFlags
                xmlFlags.SetFlag("XMLBinary", True)
            End If

            Dim xmlSerializer As IXMLSerializer
            xmlSerializer = New XMLSerializer
            xmlSerializer.WriteObject(xmlWriter, Nothing, xmlFlags, "", "", obj)

            sXML = xmlStream.SaveToString()

        Catch ex As Exception
            ' On failure the returned string holds the error message and stack trace instead of
            ' XML, so callers cannot tell the two apart by type.
            sXML = ex.Message & ", " & ex.StackTrace
        End Try

        Return sXML

    End Function

    ''' <summary>
    ''' Deserialize an object from a file
    ''' </summary>
    ''' <param name="file">file to deserialize from</param>
    ''' <returns>the deserialized object</returns>
    ''' 
    Public Shared Function DeserializeObject(ByVal file As System.String) As Object
        ' There is no handler here, so a missing file or unreadable XML raises to the caller.
        Dim xmlReader As IXMLReader
        xmlReader = New XMLReader
        Dim xmlStream As IXMLStream
        xmlStream = New XMLStream
        xmlStream.LoadFromFile(file)
        xmlReader.ReadFrom(xmlStream)
        Dim xmlSerializer As IXMLSerializer
        xmlSerializer = New XMLSerializer
        DeserializeObject = xmlSerializer.ReadObject(xmlReader, Nothing, Nothing)
    End Function
    ''' <summary>
    ''' Ensures the ID table exists.  It should normally exist.  Use CreateUniqueIDTables for a more proactive creation method.
    ''' </summary>
    ''' <param name="sMsg">Error message if needed</param>
    ''' <returns>True for success, False for failure</returns>
    ''' <remarks></remarks>
    ''' 
    Public Shared Function CreateIDTable(ByRef sMsg As String, Optional ByVal ConfigName As String = "HydroConfig", Optional ByVal MapName As String = "") As Boolean

        CreateIDTable = True

        Try
            Dim iHwnd As Integer
            Dim sWorkspace As String = apProgMgr.GetVectorLocation(ConfigName, MapName)
            ' An incomplete configuration gives no start folder for the browse dialog.
            If sWorkspace = apProgMgr.GetResString(ApFramework9.ApKeyConstants.apConfigInComplete) Then sWorkspace = ""

            ' Without an application window, 0 is passed as the owner handle.
            If pApp Is Nothing Then
                iHwnd = 0
            Else
                iHwnd = pApp.hWnd
            End If
            Dim pWorkspace As IWorkspace = apProgMgr.pUtils.BrowseForWorkSpace(iHwnd, sWorkspace, "Browse for workspace", False, "Browse Workspace")
            ' If the browse is cancelled, no table is created and True is still returned.
            If Not (pWorkspace Is Nothing) Then CreateIDTable = CreateIDTable(pWorkspace, sMsg)
        Catch ex As Exception
            CreateIDTable = False
        Finally

        End Try

    End Function

    Public Shared Function CreateIDTable(ByVal pWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspace, ByRef sMsg As String) As Boolean

        Dim bReturn As Boolean = False
        CreateIDTable = True
        Try
            apProgMgr.CreateUniqueIdTables(pWorkspace, Nothing, Nothing, "LAYERKEY", "HYDROID", "LAYERNAME", "", "IDNAME")

            CreateIDTable = True
        Catch ex As Exception
            ' New messages are appended on a new line, keeping whatever sMsg already held.
            sMsg = sMsg & vbCrLf & ex.Message
            CreateIDTable = False
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Returns an arraylist of layers in the table of contents.
    ''' </summary>
    ''' <param name="pMap"></param>
    ''' <param name="bGroupLayersOnly"></param>
    ''' <param name="bDatasetName">doesn't do anything currently</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function getLayersInMap(ByVal pMap As IMap, Optional ByVal bGroupLayersOnly As Boolean = False, Optional ByVal bDatasetName As Boolean = False) As ArrayList

        Dim start As Long = DateTime.Now.Ticks
        ' The list is created first, so a null map or any error returns an empty or partial list
        ' rather than Nothing.
        getLayersInMap = New ArrayList


        Dim iCounter As Integer
        Dim pFLayer As ESRI.ArcGIS.Carto.IFeatureLayer

        Try

            Dim iLayerCount As Integer = pMap.LayerCount
            If iLayerCount > 0 Then

                Dim playerTest As ILayer
                For iCounter = 0 To iLayerCount - 1
                    playerTest = pMap.Layer(iCounter)

                    ' Layers whose Valid is False are skipped, and an invalid group layer is
                    ' skipped together with all its children.
                    If playerTest.Valid Then
                        If TypeOf playerTest Is ESRI.ArcGIS.Carto.IGroupLayer Then

                            ' With bGroupLayersOnly, top-level group layers are added themselves
                            ' rather than expanded. Top-level non-group layers are still added in
                            ' either mode.
                            If bGroupLayersOnly = True Then
                                getLayersInMap.Add(playerTest)
                            Else
                                ' Nested group layers are flattened into the list, and the group
                                ' layers themselves are not added.
                                getLayersInGroupLayer(playerTest, getLayersInMap)
                            End If

                        Else
                            getLayersInMap.Add(playerTest)
                        End If
                    End If

                Next
            End If

        Catch ex As Exception

        End Try

    End Function


    ''' <summary>
    ''' Appends the non-group layers beneath pLayerIn to arReturn and returns how many were added,
    ''' counting all nesting levels.
    ''' </summary>
    Public Shared Function getLayersInGroupLayer(ByVal pLayerIn As ESRI.ArcGIS.Carto.IGroupLayer, ByVal arReturn As ArrayList) As Integer
        Try
            If pLayerIn.Valid Then
                Dim pLayerCol As ESRI.ArcGIS.Carto.ICompositeLayer
                pLayerCol = pLayerIn
                Dim iLCount As Integer = pLayerCol.Count
                Dim iCount As Integer

                Dim playerTest As ILayer
                For iCount = 0 To iLCount - 1
                    playerTest = pLayerCol.Layer(iCount)
                    If playerTest.Valid Then
                        If TypeOf playerTest Is ESRI.ArcGIS.Carto.IGroupLayer Then

                            ' The recursive count is added so the total covers nested groups.
                            getLayersInGroupLayer = getLayersInGroupLayer + getLayersInGroupLayer(playerTest, arReturn)

                        Else
                            arReturn.Add(playerTest)
                            getLayersInGroupLayer = getLayersInGroupLayer + 1
                        End If
                    End If
                Next

            End If


        Catch ex As Exception

        End Try

    End Function
    ''' <summary>
    ''' Attempt to find table with given name.  Does not search subdirectories or look with extensions
    ''' </summary>
    ''' <param name="pWorkspace">ESRI Workspace to be searched (filegdb, Folder, workspace, et al..)</param>
    ''' <param name="sName">Table name... Case insensitive</param>
    ''' <returns>ITable of the dataset with the given name</returns>
    ''' <remarks></remarks>
    Public Shared Function OpenTableByName(ByVal pWorkspace As IWorkspace, ByVal sName As String) As ITable

        OpenTableByName = Nothing

        Try
            Dim pDS As IDataset 'The interface for all Datasets and subClasses
            pDS = OpenDatasetByName(pWorkspace, sName, esriDatasetType.esriDTAny)
            ' This assignment converts IDataset to ITable. A dataset that is not a table fails the
            ' cast, which is caught, and Nothing is returned, the same as for a name that is not
            ' found.
            OpenTableByName = pDS

        Catch ex As Exception
        End Try


    End Function

    ''' <summary>
    ''' Attempt to find IDataset with given name.  Does not search subdirectories or look with extensions
    ''' </summary>
    ''' <param name="pWorkspace">ESRI Workspace to be searched (filegdb, Folder, workspace, et al..)</param>
    ''' <param name="sName">IDataset name... Case insensitive</param>
    ''' <param name="DataType">Defaults to any type, give a value to search for a specific type</param>
    ''' <returns>IDataset</returns>
    ''' <remarks></remarks>
    Public Shared Function OpenDatasetByName(ByVal pWorkspace As IWorkspace, ByVal sName As String, Optional ByVal DataType As esriDatasetType = esriDatasetType.esriDTAny) As IDataset

        Dim pDS As IDataset 'The interface for all Datasets and subClasses
        OpenDatasetByName = Nothing 'Initialize the return variable (also acts as a boolean)
        ' A null name raises here. There is no handler, so the exception reaches the caller.
        sName = sName.ToLower.Trim 'standardize the value we will be searching for

        Dim pEnumDS As IEnumDataset 'We can restrict the iterator to DataType, or we can treat everything as the general case
        pEnumDS = pWorkspace.Datasets(DataType)
        pDS = pEnumDS.Next
        Do Until pDS Is Nothing 'if the end of the collection has been reached, it is equal to nothing

            Dim sDSname As String = pDS.Name 'Lets standardize the name for case-insensitive comparison
            sDSname = sDSname.ToLower

            '____IF name matches, or ends with name, so we don't have to be exact in arguments
            If sDSname = sName Or sDSname.EndsWith(String.Concat(".", sName)) Then
                OpenDatasetByName = pDS
                Exit Do 'found it, so leave the loop
            End If
            pDS = pEnumDS.Next 'Increment the enumerator
        Loop

    End Function
    ''' <summary>
    ''' Add raster to map
    ''' </summary>
    Function AddRasterDatasetToMap(ByVal app As ESRI.ArcGIS.Framework.IApplication, _
                   ByVal rasterDataset As IRasterDataset, ByVal name As String, _
                   ByVal visible As Boolean, ByVal expand As Boolean)
        Try
            Dim rasterLayer As IRasterLayer = New RasterLayer
            rasterLayer.CreateFromDataset(rasterDataset)
            rasterLayer.Visible = visible
            rasterLayer.Name = name
            ' The layer is expanded before it is added. A failure in either step is swallowed and
            ' the layer is not added.
            Call Me.ExpandLayer(rasterLayer, expand)
            apUtilsGen.AddLayer(app, rasterLayer)
            Exit Function
        Catch ex As Exception
        End Try

    End Function

    ' Expand the layer in TOC
    Function ExpandLayer(ByVal layer As ESRI.ArcGIS.Carto.ILayer, ByVal isExpand As Boolean)

        Dim layerInfo As ILegendInfo = layer
        ' Only the first legend group is changed. A layer without ILegendInfo raises here.
        Dim legendGroup As ILegendGroup = layerInfo.LegendGroup(0)
        legendGroup.Visible = isExpand

    End Function

    '''<summary>Returns dissovled featureclass from the supplied feature layer.</summary>

    ''' <param name="pLayer">A IFeaturelayer</param>

    ''' <param name="pWS">A IWorkspace: The geodatabase workspace into which the dissolved featureclass will be written.</param>

    ''' <param name="dissolveField">A System.String: The field or fields on which to dissolve.  If you omit dissolve fields entirely, Geoprocessing dissolves all the features into a single feature.</param>

    ''' <param name="SummaryFields">A System.String: 

    ''' A text string listing the attribute fields and the statistics to calculate for those fields while dissolving.  The syntax of the string is:Field1 Statistic1;Field2 Statistic2;...FieldN StatisticN   Available statistics include the following:SUM—Adds the values.MEAN—Calculates the average of all values.MAX—Selects the highest value.MIN—Selects the lowest value.FIRST—Selects the first value.LAST—Selects the last value.COUNT—Counts the number of features. 

    ''' Examples:POP1990 SUM;POP1994 SUMMAX_WINDGUST MAX;MAX_WINVELOCITY MAXValue Table 

    ''' </param>

    ''' <param name="sOutputName">A System.String that represents the new feature class name</param>

    ''' <returns>A IFeatureLayer</returns>

  Shared Function DissolveFeatures(ByVal pLayer As ESRI.ArcGIS.Carto.IFeatureLayer, ByVal pWS As ESRI.ArcGIS.Geodatabase.IWorkspace, ByVal dissolveField As String, ByVal SummaryFields As String, ByVal sOutputName As String) As ESRI.ArcGIS.Carto.IFeatureLayer



        ' Any runtime error jumps to L0, which shows a message box and returns Nothing.
        On Error GoTo L0
        Dim pBasicGP As IBasicGeoprocessor
        Dim pOutputDataset As IDatasetName
        Dim pOutputFeatureClassName As IFeatureClassName
        Dim pTable As ITable = pLayer
        Dim pFeatureClass As IFeatureClass = pLayer.FeatureClass
        Dim pWSName As IWorkspaceName
        Dim pDissolvedOutputFC As ITable
        Dim pOutputFeatureClass As IFeatureClass
        Dim pReturnFeatureLayer As IFeatureLayer

        If pTable Is Nothing Then Return Nothing

        pOutputFeatureClassName = New FeatureClassName
        With pOutputFeatureClassName

            .FeatureType = esriFeatureType.esriFTSimple
            ' The output copies the shape field name and geometry type from the input feature
            ' class.
            .ShapeFieldName = pFeatureClass.ShapeFieldName
            .ShapeType = pFeatureClass.ShapeType

        End With

        pWSName = New WorkspaceName
        ' The factory ProgID is chosen by workspace type. Any other workspace type leaves the
        ' ProgID unset.
        If pWS.WorkspaceFactory.WorkspaceType = esriWorkspaceType.esriLocalDatabaseWorkspace Then
            pWSName.WorkspaceFactoryProgID = "esriCore.AccessWorkspaceFactory"
        End If
        If pWS.WorkspaceFactory.WorkspaceType = esriWorkspaceType.esriFileSystemWorkspace Then
            pWSName.WorkspaceFactoryProgID = "esriCore.ShapefileWorkspaceFactory"
        End If
        If pWS.WorkspaceFactory.WorkspaceType = esriWorkspaceType.esriRemoteDatabaseWorkspace Then
            pWSName.WorkspaceFactoryProgID = "esriCore.SdeWorkspaceFactory"
        End If
        pWSName.PathName = pWS.PathName

        pOutputDataset = pOutputFeatureClassName
        pOutputDataset.Name = sOutputName
        pOutputDataset.WorkspaceName = pWSName

        pBasicGP = New BasicGeoprocessor

        ' False dissolves every feature in the layer's table, ignoring any current selection on
        ' the layer.
        pDissolvedOutputFC = pBasicGP.Dissolve(pTable, False, dissolveField, SummaryFields, pOutputDataset)
        pOutputFeatureClass = pDissolvedOutputFC
        ' A result that is not a feature class returns Nothing after a message.
        If pOutputFeatureClass Is Nothing Then MsgBox("IFeatureClass QI Failed") : Return pReturnFeatureLayer

        pReturnFeatureLayer = New FeatureLayer
        pReturnFeatureLayer.FeatureClass = pOutputFeatureClass
        pReturnFeatureLayer.Name = pOutputFeatureClass.AliasName
        Return pReturnFeatureLayer




L0:
        MsgBox("error" & Err.Description)
        Return Nothing

    End Function

    ''' <summary>
    ''' Returns a featurecursor for the given selectionset of the feature layer
    ''' </summary>
    ''' <param name="featureLayer">IFeatureLayer</param>
    ''' <param name="featureCursor">Returns featurecursor for active selection (if no selection then all features)</param>
    ''' <param name="selCount">Returns record count for active selection</param>
    ''' <param name="selectionSet">Returns ISelectionSet</param>
    ''' <param name="selectedAll">Returns True if no selection, and ISelectionSet returns the entire dataset</param>
    ''' <returns></returns>
    ''' 
    Public Function GetSelectionFeatureLayer(ByVal featureLayer As IFeatureLayer, ByRef featureCursor As IFeatureCursor, ByRef selCount As Long, Optional ByRef selectionSet As ISelectionSet = Nothing, Optional ByRef selectedAll As Boolean = False) As String


        ' Returns Nothing on success and the exception text on failure, so callers test the string
        ' rather than a Boolean.
        Try
            Dim pFeatureClass As IFeatureClass = featureLayer.FeatureClass
            Dim pSelection As IFeatureSelection = featureLayer
            selectionSet = pSelection.SelectionSet
            ' With no selection, every feature is selected as a snapshot in the default scratch
            ' workspace, and the count comes from the whole table.
            If selectionSet.Count = 0 Then
                Dim pScratchfactory As IScratchWorkspaceFactory = New ESRI.ArcGIS.DataSourcesGDB.ScratchWorkspaceFactory
                Dim pScratchwork As IWorkspace = pScratchfactory.DefaultScratchWorkspace
                selectionSet = pFeatureClass.Select(Nothing, esriSelectionType.esriSelectionTypeSnapshot, esriSelectionOption.esriSelectionOptionNormal, pScratchwork)
                ' The cursor is non-recycling, so each feature returned is a separate object that
                ' can be held after the next call.
                selectionSet.Search(Nothing, False, featureCursor)
                Dim pTable As ITable = pFeatureClass
                selCount = pTable.RowCount(Nothing)
                selectedAll = True
            Else
                selectionSet.Search(Nothing, False, featureCursor)
                selCount = selectionSet.Count
            End If
        Catch ex As Exception
            Return ex.ToString
        Finally

        End Try


    End Function

    ''' <summary>
    ''' Reassign selection to active map.
    ''' </summary>
    ''' <param name="map">Parent map of Textboxlayer</param>
    ''' <param name="featureLayer">FeatureLayer of selected features</param>
    ''' <param name="selectionset">ISelectionSet to reassign to the map</param>
    ''' <returns>True for success, False for failure</returns>
    ''' 
    Public Function ReAssignSelectionSet(ByVal map As ESRI.ArcGIS.Carto.IMap, ByVal featureLayer As ESRI.ArcGIS.Carto.IFeatureLayer, ByVal selectionset As ESRI.ArcGIS.Geodatabase.ISelectionSet) As Boolean


        Try
            Dim pFeatureSelection As ESRI.ArcGIS.Carto.IFeatureSelection = featureLayer
            pFeatureSelection.SelectionSet = selectionset
            Dim pSelectionEvents As ESRI.ArcGIS.Carto.ISelectionEvents = map
            ' Raising SelectionChanged on the map makes views and listeners pick up the reassigned
            ' set.
            pSelectionEvents.SelectionChanged()
            ReAssignSelectionSet = True
        Catch ex As Exception
            ReAssignSelectionSet = False
        End Try


    End Function

    ''' <summary>
    ''' Delete elements by name from graphics container
    ''' </summary>
    ''' <param name="graphContainer">Graphics container to remove elements from</param>
    ''' <param name="name">Name of the elements to remove</param>
    ''' <returns>Returns a string if there's an error.</returns>
    Public Function DeleteElementsByName(ByVal graphContainer As IGraphicsContainer, ByVal name As String) As String

        Dim element As ESRI.ArcGIS.Carto.IElement
        Dim elementProps As IElementProperties

        Try
            graphContainer.Reset()
            element = graphContainer.Next
            Do Until element Is Nothing
                elementProps = element
                ' The name comparison ignores case.
                If UCase(elementProps.Name) = UCase(name) Then
                    graphContainer.DeleteElement(element)
                    ' Deleting during enumeration disturbs the container's position, so the scan
                    ' restarts from the first element after each removal. Every element with a
                    ' matching name is removed.
                    graphContainer.Reset()
                End If
                element = graphContainer.Next
            Loop
        Catch ex As Exception
            Return ex.ToString
        End Try

    End Function

    ''' <summary>
    ''' Set element name.
    ''' </summary>
    ''' <param name="element">IElement to set name to.</param>
    ''' <param name="name">Name of element.</param>
    ''' <returns>String if an error occurs.</returns>
    ''' 
    Public Function SetElementName(ByVal element As ESRI.ArcGIS.Carto.IElement, ByVal name As String) As String

        Dim elementProps As IElementProperties

        Try
            ' The element must support IElementProperties. Otherwise the cast fails and the error
            ' text is returned.
            elementProps = element
            elementProps.Name = name
        Catch ex As Exception
            Return ex.ToString
        End Try


    End Function

    ''' <summary>
    ''' Accepts a geometry and SpatialRelation to query the tablename on the featureClass.
    ''' </summary>
    ''' <param name="featureClass">IFeatureClass to query (should be an ApTable)</param>
    ''' <param name="geometry">IGeometry to use as the where clause</param>
    ''' <param name="SpatialRelation">SpatialRelation to query by</param>
    ''' <returns>IFeatureCursor of the featureClass features that meet the criterion.</returns>
    ''' <remarks></remarks>
    Public Function SpatialQuery(ByRef featureClass As IFeatureClass, ByRef geometry As IGeometry, ByVal SpatialRelation As esriSpatialRelEnum, ByRef featureCount As Long) As IFeatureCursor

        Dim pFilter As ISpatialFilter
        Dim pFCursor As IFeatureCursor
        Try
            pFilter = New SpatialFilter
            With pFilter
                .Geometry = geometry
                .GeometryField = featureClass.ShapeFieldName
                .SpatialRel = SpatialRelation
            End With
            ' The count below comes from a second query with the same filter, separate from this
            ' cursor.
            pFCursor = featureClass.Search(pFilter, False)
            featureCount = featureClass.FeatureCount(pFilter)
            Return pFCursor
        Catch ex As Exception
            ' On failure Nothing is returned and featureCount keeps its previous value.
            Return Nothing
        Finally
            pFilter = Nothing
        End Try


    End Function

    ''' <summary>
    ''' Accepts a geometry and SpatialRelation to query the tablename on the featureClass.
    ''' </summary>
    ''' <param name="featureClass">IFeatureClass to query (should be an ApTable)</param>
    ''' <param name="geometry">IGeometry to use as the where clause</param>
    ''' <param name="SpatialRelation">SpatialRelation to query by</param>
    ''' <returns>ISelectionSet of the features that meet the criterion.</returns>
    Public Function SpatialQuery(ByRef featureClass As IFeatureClass, ByRef geometry As IGeometry, ByVal SpatialRelation As esriSpatialRelEnum) As ISelectionSet


        Dim pFilter As ISpatialFilter
        Dim pSelectionset As ISelectionSet
        Try
            pFilter = New SpatialFilter
            With pFilter
                .Geometry = geometry
                .GeometryField = featureClass.ShapeFieldName
                .SpatialRel = SpatialRelation
            End With
            Dim pScratchWorkspacefactory As IScratchWorkspaceFactory
            pScratchWorkspacefactory = New ScratchWorkspaceFactory
            Dim pScratchWorkspace As IWorkspace
            pScratchWorkspace = pScratchWorkspacefactory.DefaultScratchWorkspace
            ' An ID-set selection keeps only object IDs, in the scratch workspace. Nothing is
            ' returned on failure.
            pSelectionset = featureClass.Select(pFilter, esriSelectionType.esriSelectionTypeIDSet, esriSelectionOption.esriSelectionOptionNormal, pScratchWorkspace)
            Return pSelectionset

        Catch ex As Exception
        Finally
            pFilter = Nothing
        End Try


    End Function

End Class
