' An ArcMap command that records, in a database table, how much of each model-grid cell lies
' inside each selected study-area polygon. OnClick gets an OLE DB connection string, either from
' the framework configuration or from a dialog, opens the connection kept in m_connection, and
' calls StudyAreaIntersectWp. StudyAreaIntersectWp asks the framework to resolve a StudyArea layer
' and a ModelGrid layer with a Cell_ID field, then hands them to StudyAreaIntersectWk.
' StudyAreaIntersectWk creates an intersect table named after the study-area feature class and
' inserts one cell, area and fraction row per pair that is not already stored. The connection must
' be open before StudyAreaIntersectWk runs, and OnClick's Finally block closes it.
Imports System
Imports System.Data
Imports System.Data.OleDb
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Utility.BaseClasses
Imports ESRI.ArcGIS.Utility.CATIDs
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry



''' <summary>
''' The ComClass attribute exposes the command to COM under the three GUIDs declared below, and
''' BaseCommand supplies the caption, category and tooltip fields that the constructor fills.
''' </summary>
<ComClass(StudyAreaIntersect.ClassId, StudyAreaIntersect.InterfaceId, StudyAreaIntersect.EventsId)> _
Public Class StudyAreaIntersect
    Inherits BaseCommand

#Region "Class Member Variables"

    ''' <summary>
    ''' Opened in OnClick and used by every SQL command in StudyAreaIntersectWk; it is set back to
    ''' Nothing when it is closed.
    ''' </summary>
    private m_connection As OleDBConnection

#End Region
#Region "COM GUIDs"
    ' These  GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing 
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "beda1f37-d269-436f-87a6-8872eb83c913"
    Public Const InterfaceId As String = "1a1d59af-2f03-4965-b73e-24b369d757d7"
    Public Const EventsId As String = "be7e703a-0e63-4e02-9d08-394640bc6eaf"
#End Region

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' COM registration passes the registry key to MxCommands so that the command is listed in
    ''' ArcMap's command category.
    ''' </summary>
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        ' Required for ArcGIS Component Category Registrar support
        MxCommands.Register(regKey)
    End Sub

    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        ' Required for ArcGIS Component Category Registrar support
        MxCommands.Unregister(regKey)
    End Sub

#End Region

#Region "Class Member Variables"

    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeView As IActiveView
    Private m_mouseCursor As IMouseCursor
    ''' <summary>
    ''' Built in OnCreate; its SpatialQuery method supplies the grid-cell cursors in
    ''' StudyAreaIntersectWk, while the SQL query table and template lookup are reached through the
    ''' type name.
    ''' </summary>
    Private m_apConfigIXDEZO As ApConfigIXDEZO

    Private m_utilsGen As ApFramework9.ApUtilsGen = New ApFramework9.ApUtilsGenClass

    ''' <summary>
    ''' Stays empty until OnCreate or OnClick falls back to the caption; it is sent to the framework
    ''' as the help topic.
    ''' </summary>
    Dim m_helpTopic As String

#End Region

    ''' <summary>
    ''' Only sets the display strings that BaseCommand shows in ArcMap; m_name is the command's
    ''' programmatic name.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        Try
            m_caption = "Intersect Study Area"
            m_category = "MiviBex"
            m_message = "Intersect Study Area"
            m_toolTip = "Intersect Study Area"
            m_name = "IntersectStudyArea"
        Catch ex As Exception
            MsgBox("ApTool construction failure: " + ex.Message, MsgBoxStyle.Exclamation, "Warning")
        End Try
    End Sub

    ''' <summary>
    ''' The application, document and helper fields are set only when the hook is an ArcMap
    ''' application; with any other hook they stay Nothing.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            If TypeOf hook Is IMxApplication Then
                m_app = CType(hook, IApplication)
                m_doc = CType(m_app.Document, IMxDocument)

                m_apConfigIXDEZO = New ApConfigIXDEZO(m_app, False, "ApN")
                m_helpFile = ApConfig.helpFileName
                ' IIf keeps a topic that is already set and otherwise uses the caption.
                m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
            End If
        Catch ex As Exception
            ApConfigG.ShowMsg("ApCommand creation failure: " + ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        Finally
        End Try
    End Sub

    Public Overrides Sub OnClick()
        Try
            ' The document and focus map are read again on every click, so the command works on
            ' whichever map is active at that moment, not the one active at creation.
            m_doc = CType(m_app.Document, IMxDocument)
            m_map = m_doc.FocusMap
            m_activeView = m_map
            m_mouseCursor = New MouseCursor

             ' The command stops here unless the ArcMap document has been saved.
             If Not ApConfig.apProgMgr.pUtils.IsDocumentSaved(m_app, "Please save the ArcMap document before continuing.", m_toolTip) Then Exit Sub
             m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
             Dim connectionString As String
             ' The connection string is read from the ConnectionString parameter of the MiviBex
             ' function in the framework configuration.
             connectionString = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName, _
                                  "MiviBex", _
                                  "ConnectionString")
             ' The connection dialog appears only when the configuration gives no string and no
             ' dialog instance is currently held; it is shown modally.
             If connectionString = "" AndAlso MiviBex.ApConfigIXDEZO.frmConnection Is Nothing Then
                 MiviBex.ApConfigIXDEZO.frmConnection = New frmConnection()
                 MiviBex.ApConfigIXDEZO.frmConnection.ShowDialog()
                 ' If the form reference was cleared while the dialog was open, the command stops;
                 ' if the user cancelled, the reference is dropped so that the next click builds a
                 ' fresh dialog.
                 If MiviBex.ApConfigIXDEZO.frmConnection Is Nothing Then
                     MsgBox("SQL Connection string to the database is not defined in the XML!", MsgBoxStyle.OkOnly, m_caption)
                     Exit Sub
                 ElseIf MiviBex.ApConfigIXDEZO.frmConnection.m_cancel Then
                     MiviBex.ApConfigIXDEZO.frmConnection = Nothing
                     Exit Sub
                 End If
                 ' The trimmed combo-box text becomes the connection string, and the form
                 ' reference is released either way.
                 connectionString = Trim(MiviBex.ApConfigIXDEZO.frmConnection.cboConnString.Text)
                 MiviBex.ApConfigIXDEZO.frmConnection = Nothing
                 If connectionString = "" Then
                     MsgBox("SQL Connection string to the database is not defined.", MsgBoxStyle.OkOnly, m_caption)
                     Exit Sub
                 End If
             End If
             ' If opening the connection fails, the full exception text is shown and the command
             ' ends; the outer Finally still runs.
             m_connection = New OleDbConnection(connectionString)
             Try
                 m_connection.Open()
             Catch ex As Exception
                 MsgBox(ex.ToString, MsgBoxStyle.OkOnly, m_caption)
                 Exit Sub
             End Try

             ' Passing 0 means not silent, so the summary message from the worker is displayed.
             StudyAreaIntersectWp(0)
        Catch ex As Exception
            ApConfigG.ShowMsg("ApCommand activation failure: " + ex.Message, MsgBoxStyle.Exclamation, "Warning")
        Finally
            ' The connection is closed, and its reference cleared, only when it is still open.
            If Not m_connection Is Nothing Then
                If m_connection.State = ConnectionState.Open Then
                    m_connection.Close()
                    m_connection = Nothing
                End If
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Builds the layer request, lets the framework resolve it, and runs the worker. StudyArea and
    ''' ModelGrid are added keyed by tag name, which is how StudyAreaIntersectWk looks them up
    ''' later. The dCollection sent to the framework carries the title, help file and topic, a
    ''' verify flag of 1, the map name and the configuration node, each keyed by a framework
    ''' resource string. A non-zero silent value suppresses the final message box.
    ''' </summary>
    Private Function StudyAreaIntersectWp(ByVal silent As Integer) As Long
        Try
            Dim errorMsg As String
            Dim fieldsMD As ApFramework9.ApFields
            Dim fieldMD As ApFramework9.ApField
            Dim apLayersMD As ApFramework9.ApLayers
            Dim apLayerMD As ApFramework9.ApLayer
            Dim collectionReturn As ApFramework9.dCollection
            Dim n As Long
            Dim errCurrent As ApFramework9.ApError
            Dim configurationFileName As String
            Dim msg As String

            If ApConfig.apProgMgr Is Nothing Then
                MsgBox("ApFramework9 is not loaded, load the framework and try again!")
                Exit Function
            End If

            apLayersMD = New ApFramework9.ApLayersClass

            apLayerMD = apLayersMD.Create("StudyArea", True)
            apLayersMD.Add(apLayerMD, apLayerMD.TagName)

            apLayerMD = apLayersMD.Create("ModelGrid", True)
            apLayersMD.Add(apLayerMD, apLayerMD.TagName)

            ' Because apLayerMD now refers to ModelGrid, the Cell_ID integer field is required of
            ' the grid layer only.
            fieldsMD = apLayerMD.Fields

            fieldMD = fieldsMD.Create("Cell_ID", ApFramework9.ApFieldMustExist.apNo, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger)
            fieldsMD.Add(fieldMD, fieldMD.TagName)

            collectionReturn = New ApFramework9.dCollectionClass()
            collectionReturn.Add(m_caption, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.TITLE))
            collectionReturn.Add(ApConfigG.getAppPath & ApConfig.helpFileName, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.HELPFILENAME))
            collectionReturn.Add(m_helpTopic, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.HELPTOPIC))
            collectionReturn.Add(1, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.VERIFY))
            collectionReturn.Add(m_map.Name, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.MAPNAME))
            configurationFileName = "ArcHydroTools.xml"
            collectionReturn.Add(ApConfig.configNodeName(configurationFileName), ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.CONFIGNODENAME))
            ' The framework's reply replaces the request collection; a Nothing reply is treated as
            ' a failure.
            collectionReturn = ApConfig.apProgMgr.GetApLayersByCollection(apLayersMD, collectionReturn)
            If collectionReturn Is Nothing Then
                errorMsg = "Problem with input themes.  Operation cancelled!"
                Throw New ApplicationException(errorMsg)
            End If

            ' The reply is keyed by the strings "0" and "1"; "" & 0 turns the number into the key
            ' "0", which holds the resolved layers.
            apLayersMD = collectionReturn.GetValue("" & 0)
            If apLayersMD Is Nothing Then
                ' With no layers, a missing error object or a W_NOTCREATEDSUCESS error ends the
                ' call quietly; any other error is raised with its own text placed before the
                ' standard message.
                errCurrent = collectionReturn.GetValue("" & 1)
                If errCurrent Is Nothing Then
                    Exit Function
                End If
                errorMsg = "Problem with input themes.  Operation cancelled!"
                If errCurrent.Number <> ApFramework9.ApConstants.W_NOTCREATEDSUCESS Then
                    errorMsg = errCurrent.toString & " " & errorMsg
                    Throw New ApplicationException(errorMsg)
                End If
                Exit Function
            End If
          
            If apLayersMD.Count = 0 Then
                errorMsg = "Problem with input layers,Operation cancelled!"
                Throw New ApplicationException(errorMsg)
            End If
            ' msg is filled by reference with either a success note, a no-selection note or an
            ' exception text.
            n = StudyAreaIntersectWk(apLayersMD, m_caption, msg)

            If silent = 0 AndAlso msg <> "" Then
                MsgBox(msg, MsgBoxStyle.Information, m_caption)
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information, "DisplayTotalWp")
        End Try
    End Function

    ''' <summary>
    ''' Fills the intersect table for the selected study-area features. For each feature it either
    ''' records the feature itself as a cell with fraction 1, when both tags name the same layer, or
    ''' finds every intersecting grid cell and stores the share of that cell's area that lies inside
    ''' the feature. Existing pairs are checked with a count query before each insert, so running
    ''' the command again adds only new pairs. The result is reported through msgReturn.
    ''' </summary>
    Function StudyAreaIntersectWk(ByVal apLayers As ApFramework9.ApLayers, _
                       ByVal title As String, ByRef msgReturn As String) As Long
        Dim apLayer As ApFramework9.ApLayer
        Dim pFeatCls As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Dim pFeatLayer As ESRI.ARcGIS.Carto.IFeatureLayer
        Dim pFeatCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor
        Dim pFeatureCursor1 As IFeatureCursor
        Dim isSameLayer As Boolean = False

        Try
            Dim pFeat As ESRI.ArcGIS.Geodatabase.IFeature

            Dim apLayer1 As ApFramework9.ApLayer
            Dim pFeatCls1 As ESRI.ArcGIS.Geodatabase.IFeatureClass
            Dim pFeatLayer1 As ESRI.ARcGIS.Carto.IFeatureLayer
            Dim pFeat1 As ESRI.ArcGIS.Geodatabase.IFeature

            Dim fieldKey1 As ApFramework9.ApField

            Dim fs As ESRI.ArcGIS.Carto.IFeatureSelection
            Dim selectionSet As ESRI.ArcGIS.Geodatabase.ISelectionSet
            Dim selectionSetCount As Long

            Dim msg1 As String
            Dim pData As ESRI.ArcGIS.Geodatabase.IDataset

            Dim IntersectTablename As String
            Dim SQLCheckIntersectQuery As String
            Dim SQLInsertQuery As String
            Dim SQLText As String
            Dim rowcount As Long
            Dim sqlString1 As String
            Dim cell_num As Object

            Dim pSqlTable As ITable

            Dim areaValue As Double
            Dim areaId As Long
            Dim SQLFractionQuery As String

            Dim iarea As IArea
            Dim iarea1 As IArea

            Dim pFeatureCursor2 As IFeatureCursor
            Dim ITop1 As ITopologicalOperator
            Dim overlayResult1 As IGeometry
            Dim UserConnection As System.Data.OleDb.OleDbCommand
            Dim newCmd As System.Data.OleDb.OleDbCommand

            ' Each layer's field list is updated against its feature class before fieldKey1.index
            ' is read from the grid fields.
            apLayer = apLayers.GetApLayerByTagName("StudyArea")
            pFeatLayer = apLayer.pLayer
            pFeatCls = pFeatLayer.FeatureClass ' pFeatclass of studyarea
            apLayer.Fields.UpdateFieldsIndex2(pFeatCls)

            apLayer1 = apLayers.GetApLayerByTagName("ModelGrid")
            pFeatLayer1 = apLayer1.pLayer
            pFeatCls1 = pFeatLayer1.FeatureClass   'pFeatclass of modelgrid
            apLayer1.Fields.UpdateFieldsIndex2(pFeatCls1)

            pSqlTable = ApConfigIXDEZO.SQLQueryTable
            UserConnection = New System.Data.OleDb.OleDbCommand

            pData = CType(pFeatCls, IDataset)
            ' For a study-area feature class named Basins, the table is Basins_INT, which replaces
            ' the IntTable placeholder in the CreateAreaIntersect template.
            IntersectTablename = pData.Name & "_INT"

            SQLFractionQuery = ApConfigIXDEZO.GetSQLQuery(pSqlTable, "CreateAreaIntersect")
            If SQLFractionQuery = "" Then
                ApConfigG.ShowMessage("SQL query string to create area intersect table is not defined in EPASQLString table in ArcHydro Schema Database!", m_caption)
                Exit Function
            End If
            SQLFractionQuery = SQLFractionQuery.Replace("IntTable", IntersectTablename)

            ' An error from the create statement is caught into msg1 and does not stop the run, so
            ' the later statements work against whatever table of that name exists. CommandTimeout
            ' 0 removes the time limit.
            Try
                UserConnection = New System.Data.OleDb.OleDbCommand(SQLFractionQuery, m_connection)
                UserConnection.CommandTimeout = 0
                rowcount = UserConnection.ExecuteNonQuery()
            Catch ex As Exception
                msg1 = ex.ToString
            End Try

            fieldKey1 = apLayer1.Fields.GetApFieldByTagName("Cell_ID")

            m_mouseCursor.SetCursor(2)
            m_app.StatusBar.Message(0) = "Getting the selection from the area layer"

            ' Only the features selected in the study-area layer are processed; with none selected
            ' the message is returned and nothing is inserted, although the create statement has
            ' already run.
            fs = pFeatLayer
            selectionSet = fs.SelectionSet
            selectionSetCount = selectionSet.Count

            If selectionSetCount = 0 Then
                msgReturn = "There are no selected features in the layer " + _
                                apLayer.Name + _
                                "." & vbCrLf + _
                                "Please select at least one feature and try again!"
                Exit Function
            End If

            ' A Nothing filter returns every selected feature, and False asks for a non-recycling
            ' cursor.
            selectionSet.Search(Nothing, False, pFeatCursor)
            pFeat = pFeatCursor.NextFeature

            ' Layers are compared by display name; when the grid layer is also used as the study
            ' area, each selected feature counts as its own cell.
            If apLayer.Name = apLayer1.Name Then
                isSameLayer = True
            End If

            m_mouseCursor.SetCursor(2)

            ' The check and insert templates use plain text placeholders (TableName, CellID,
            ' AreaID, AreaFraction) that are replaced with the values as text before each command
            ' is built.
            SQLCheckIntersectQuery = ApConfigIXDEZO.GetSQLQuery(pSqlTable, "CheckCellIDAreaID")
            If SQLCheckIntersectQuery = "" Then
                ApConfigG.ShowMessage("SQL query string to check CellID in the intersect table is not defined in EPASQLString table in ArcHydro Schema Database.", m_caption)
                Exit Function
            End If
            SQLCheckIntersectQuery = SQLCheckIntersectQuery.Replace("TableName", IntersectTablename)

            SQLInsertQuery = ApConfigIXDEZO.GetSQLQuery(pSqlTable, "InsertAreaInt")
            If SQLInsertQuery = "" Then
                ApConfigG.ShowMessage("SQL query string to insert into Area intersect table is not defined in EPASQLString table in ArcHydro Schema Database!", "")
                Exit Function
            End If
            SQLInsertQuery = SQLInsertQuery.Replace("TableName", IntersectTablename)

            While Not pFeat Is Nothing
                ' The study-area OID becomes the AreaID stored with every cell row for this
                ' feature.
                areaId = pFeat.OID               'Setting area OID 
                If isSameLayer Then
                    areaValue = 1
                    ' The grid's Cell_ID index is used on the study-area feature, which holds only
                    ' because both tags refer to the same layer.
                    cell_num = pFeat.Value(fieldKey1.index)
                    Dim intCount As Long = 0
                    ' For Cell_ID 17 and OID 3, CellID becomes 17 and AreaID becomes 3 in the
                    ' count query, and ExecuteScalar returns the number of rows already stored for
                    ' that pair.
                    sqlString1 = SQLCheckIntersectQuery.Replace("CellID", cell_num)
                    sqlString1 = sqlString1.Replace("AreaID", areaId)
                    newCmd = New System.Data.OleDb.OleDbCommand(sqlString1, m_connection)
                    newCmd.CommandTimeout = 0
                    intCount = newCmd.ExecuteScalar

                    ' A row is inserted only when no row with this cell and area pair was counted.
                    ' A query that throws ends the run, with its error as the returned message.
                    If intCount = 0 Then
                        SQLText = SQLInsertQuery.Replace("CellID", cell_num)
                        SQLText = SQLText.Replace("AreaID", areaId)
                        SQLText = SQLText.Replace("AreaFraction", areaValue)
                        newCmd = New System.Data.OleDb.OleDbCommand(SQLText, m_connection)
                        newCmd.CommandTimeout = 0
                        rowcount = newCmd.ExecuteNonQuery
                    End If
                Else
                    ' A copy of the study-area shape serves as the topological operator for every
                    ' partial-overlap intersection below.
                    ITop1 = pFeat.ShapeCopy
                    Dim HT1 As Hashtable = New Hashtable
                    ' Grid cells wholly contained by the study area are gathered first, keyed by
                    ' OID, so that they can take fraction 1 without any geometry work.
                    pFeatureCursor2 = m_apConfigIXDEZO.SpatialQuery(pFeatCls1, pFeat.ShapeCopy, esriSpatialRelEnum.esriSpatialRelContains, selectionSetCount)
                    Dim pFeature4 As IFeature = pFeatureCursor2.NextFeature
                    While Not pFeature4 Is Nothing
                        HT1.Add(CLng(pFeature4.OID), CLng(pFeature4.OID))
                        pFeature4 = pFeatureCursor2.NextFeature
                    End While
                    If Not pFeatureCursor2 Is Nothing Then
                        Marshal.ReleaseComObject(pFeatureCursor2)
                        pFeatureCursor2 = Nothing
                    End If
                    ' This second query returns every intersecting cell, contained ones included,
                    ' and each of them is written in turn.
                    pFeatureCursor1 = m_apConfigIXDEZO.SpatialQuery(pFeatCls1, pFeat.ShapeCopy, esriSpatialRelEnum.esriSpatialRelIntersects, selectionSetCount)
                    pFeat1 = pFeatureCursor1.NextFeature
                    m_mouseCursor.SetCursor(2)
                    While Not pFeat1 Is Nothing
                        cell_num = pFeat1.Value(fieldKey1.index)
                        ' The status bar shows the current cell so the user can follow progress
                        ' through long runs.
                        m_app.StatusBar.Message(0) = "Processing Cell with ID = " & cell_num

                        If HT1.ContainsValue(CLng(pFeat1.OID)) Then
                            areaValue = 1

                        Else
                            iarea = pFeat1.ShapeCopy
                            ' The fraction is measured against the cell, not the study area: a
                            ' cell of 100 square units overlapping the area by 25 gives 25 / 100 =
                            ' 0.25.
                            overlayResult1 = ITop1.Intersect(pFeat1.ShapeCopy, esriGeometryDimension.esriGeometry2Dimension)
                            iarea1 = overlayResult1
                            areaValue = iarea1.Area / iarea.Area
                        End If
                        Dim intCount As Long = 0
                        sqlString1 = SQLCheckIntersectQuery.Replace("CellID", cell_num)
                        sqlString1 = sqlString1.Replace("AreaID", areaId)
                        newCmd = New System.Data.OleDb.OleDbCommand(sqlString1, m_connection)
                        newCmd.CommandTimeout = 0
                        intCount = newCmd.ExecuteScalar

                        ' As in the same-layer branch, a pair whose count is not zero is skipped,
                        ' which keeps repeat runs from duplicating rows.
                        If intCount = 0 Then
                            SQLText = SQLInsertQuery.Replace("CellID", cell_num)
                            SQLText = SQLText.Replace("AreaID", areaId)
                            SQLText = SQLText.Replace("AreaFraction", areaValue)
                            newCmd = New System.Data.OleDb.OleDbCommand(SQLText, m_connection)
                            newCmd.CommandTimeout = 0
                            rowcount = newCmd.ExecuteNonQuery
                        End If
                        pFeat1 = pFeatureCursor1.NextFeature
                    End While
                    ' The cursor is released at the end of each feature's pass so that the next
                    ' feature's query gets a fresh one; the Finally block covers an early exit.
                    If Not pFeatureCursor1 Is Nothing Then
                        Marshal.ReleaseComObject(pFeatureCursor1)
                        pFeatureCursor1 = Nothing
                    End If
                End If
                pFeat = pFeatCursor.NextFeature()
            End While

            ' The success message is set only after every selected feature has been processed; any
            ' exception replaces it with the full exception text.
            msgReturn = "Intersect Study Area operation successfully completed."

        Catch ex As Exception
            msgReturn = ex.ToString
        Finally
            ' Both cursors are released here whether the loop finished or threw, and each
            ' reference is cleared so a second release cannot occur.
            If Not pFeatCursor Is Nothing Then
                Marshal.ReleaseComObject(pFeatCursor)
                pFeatCursor = Nothing
            End If
            If Not pFeatureCursor1 Is Nothing Then
                Marshal.ReleaseComObject(pFeatureCursor1)
                pFeatureCursor1 = Nothing
            End If
        End Try
    End Function

End Class
