' Adds an ArcMap command that fills a catalog table from the selected features and then writes a
' DSS file from the time series data. OnCreate sets the command's caption and help topic, and
' OnClick picks up the focus map and calls DSSExportPreparationWp. That method lists the four
' layers and tables it needs, with their required fields, and has the framework resolve them
' before it passes them to DSSExportPreparationWk. DSSExportPreparationWk shows frmDSSExport, then
' writes one DSSTSCATALOG row per selected TSLAYER feature inside an edit session. Finally,
' clsWriteHMSDSS writes the DSS file and a gage file. The form is shared through
' ApConfigHydro.FRM_DSSEXPORT, and the chosen path travels back to the success message through
' m_dssFilePath.
Imports System.Runtime.InteropServices
Imports ArcHydroNet.modDSS

Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem.esriProgressAnimationTypes
Imports ESRI.ArcGIS.esriSystem.esriProgressMode
Imports ESRI.ArcGIS.esriSystem.esriProgressPosition
Imports System.IO
Imports System.Data
Imports System.Xml
Imports Microsoft.VisualBasic.Interaction

''' <summary>
''' Summary description for DSSExport.
''' </summary>
<Guid("ce6ba0dd-6fa8-47e8-99c8-22719d8d3a12"), _
    ClassInterface(ClassInterfaceType.None)> _
Public Class DSSExport
    Inherits ESRI.ArcGIS.Utility.BaseClasses.BaseCommand

#Region "COM GUIDs"
    ''' <summary>
    ''' The same value appears in the Guid attribute on the class, so the two have to be changed
    ''' together.
    ''' </summary>
    Public Const ClassId As String = "ce6ba0dd-6fa8-47e8-99c8-22719d8d3a12"
    Public Const InterfaceId As String = "dde5c588-a48e-4396-b1db-559e34aa75f4"
    Public Const EventsId As String = "3ec2d703-3d05-48f0-baa0-dec21e7d90fe"
#End Region

#Region "Global Variables definitions"
    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeview As IActiveView
    Private m_apConfigHydro As ApConfigHydro
    Private m_mousecursor As IMouseCursor
    Private m_helpTopic As String
    Private m_utilsGen As ApFramework9.ApUtilsGen = New ApFramework9.ApUtilsGenClass
    'TableManager Variables
    Private m_theGDB As String
    Private m_dSSFileName As String
    ''' <summary>
    ''' Set by DSSExportPreparationWk from the dialog's file box and read by DSSExportPreparationWp
    ''' for the success message, so the work method must run before that message is shown.
    ''' </summary>
    Private m_dssFilePath As String
    Private m_timeSeriesTableName As String
    Private m_dssTypeTableName As String
#End Region

    Public Sub New()

    End Sub


    ''' <summary>
    ''' ArcMap calls this once when the command is created, before any click, so m_app is available
    ''' to OnClick and to everything it calls.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        ' The hook is cast to IApplication and kept as the source of the document, the status bar
        ' and the .mxd path.
        m_app = CType(hook, IApplication)

        m_apConfigHydro = New ApConfigHydro(m_app, False, "ApN")

        ' Set the tool bar command properties
        m_bitmap = Nothing
        m_category = "ArcHydroNet"
        m_caption = "Export to DSS"
        m_message = "Export to DSS"
        m_name = m_category + "_" + m_caption
        m_toolTip = m_caption
        m_helpFile = ApConfig.helpFileName

        ' Initialize help topic
        m_helpTopic = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName, "DSSExport", ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.HELPTOPIC))

        ' If the configuration has no help topic for DSSExport, the caption "Export to DSS" is
        ' used as the topic.
        m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
    End Sub


    ''' <summary>
    ''' The document and focus map are read again on every click, so the command follows whichever
    ''' map is active at that moment.
    ''' </summary>
    Public Overrides Sub OnClick()
        Try
            m_doc = CType(m_app.Document, IMxDocument)
            m_map = m_doc.FocusMap
            m_activeview = m_map
            m_mousecursor = New MouseCursor
            m_mousecursor.SetCursor(2)
            ' Passing 0 means not silent, so the preparation goes on to run the export and show
            ' its success message.
            DSSExportPreparationWp(0)
        Catch ex As Exception
            ' Exceptions whose message equals the text of the "not created" code are dropped
            ' without a message box; any other message is shown under the command caption.
            If StrComp(ex.Message, CStr(ApFramework9.ApConstants.W_NOTCREATEDSUCESS), CompareMethod.Text) <> 0 Then MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)
        Finally

        End Try
    End Sub

    ''' <summary>
    ''' Builds a description of each input by tag name and field list, lets the framework match it
    ''' to real layers, and only then hands the matches to the worker method. A nonzero silent value
    ''' resolves the layers but does no export.
    ''' </summary>
    Private Sub DSSExportPreparationWp(ByVal silent As Integer)

        Dim aField As ApFramework9.ApField
        Dim fields As ApFramework9.ApFields
        Dim layers As ApFramework9.ApLayers
        Dim layer As ApFramework9.ApLayer
        Dim apLayers As ApFramework9.ApLayers
        Dim aColl As ApFramework9.dCollection
        Dim layerErr As ApFramework9.ApError
        Dim retCode As Integer
        Dim strError As String
        Dim appErr As ApplicationException

        Try
            '   load the layers
            If ApConfig.apProgMgr Is Nothing Then
                MsgBox("ApFramework9 is not loaded, load the framework and try again!")
                Exit Sub
            End If
            ' Four specifications are built: TSLAYER (Name, HydroID), TSTABLE (the time series
            ' values), TSTYPEINFO (type metadata) and DSSTSCATALOG (the catalog rows written
            ' later). The worker finds them again by these tag strings, so the tags must stay in
            ' step.
            apLayers = New ApFramework9.ApLayers
            '************************Time Series Layer*****************************
            layer = apLayers.Create("TSLAYER", True, , , , esriGeometryType.esriGeometryAny)
            apLayers.Add(layer)

            'build fields for the TSLayer

            fields = layer.Fields
            ' Every field in these specifications is marked required and typed as a string.
            aField = fields.Create("Name", ApFramework9.ApFieldMustExist.apFMERequired, esriFieldType.esriFieldTypeString)
            fields.Add(aField)
            aField = fields.Create("HydroID", ApFramework9.ApFieldMustExist.apFMERequired, esriFieldType.esriFieldTypeString)
            fields.Add(aField)
            '************************Time Series Table*****************************
            layer = apLayers.Create("TSTABLE", True, ApFramework9.ApLayerType.apLtGeneric, , , esriGeometryType.esriGeometryPoint)


            apLayers.Add(layer)
            'build fields for the TSTable

            fields = layer.Fields
            aField = fields.Create("FeatureID", ApFramework9.ApFieldMustExist.apFMERequired, esriFieldType.esriFieldTypeString)
            fields.Add(aField)
            aField = fields.Create("TSTypeID", ApFramework9.ApFieldMustExist.apFMERequired, esriFieldType.esriFieldTypeString)
            fields.Add(aField)
            aField = fields.Create("TSDateTime", ApFramework9.ApFieldMustExist.apFMERequired, esriFieldType.esriFieldTypeString)
            fields.Add(aField)
            aField = fields.Create("TSValue", ApFramework9.ApFieldMustExist.apFMERequired, esriFieldType.esriFieldTypeString)
            fields.Add(aField)

            '***********************TypeInfo Table**********************************
            layer = apLayers.Create("TSTYPEINFO", True, ApFramework9.ApLayerType.apLtGeneric, , , esriGeometryType.esriGeometryPoint)


            apLayers.Add(layer)
            'build fields for the TSTypeInfo table

            fields = layer.Fields
            aField = fields.Create("Variable", ApFramework9.ApFieldMustExist.apFMERequired, esriFieldType.esriFieldTypeString) 'The variable
            fields.Add(aField)
            aField = fields.Create("TSTypeID", ApFramework9.ApFieldMustExist.apFMERequired, esriFieldType.esriFieldTypeString)
            fields.Add(aField)
            aField = fields.Create("Units", ApFramework9.ApFieldMustExist.apFMERequired, esriFieldType.esriFieldTypeString) 'Units
            fields.Add(aField)
            aField = fields.Create("IsRegular", ApFramework9.ApFieldMustExist.apFMERequired, esriFieldType.esriFieldTypeString) 'IsRegular 
            fields.Add(aField)
            aField = fields.Create("TSInterval", ApFramework9.ApFieldMustExist.apFMERequired, esriFieldType.esriFieldTypeString) 'Time Series Interval 
            fields.Add(aField)
            aField = fields.Create("DataType", ApFramework9.ApFieldMustExist.apFMERequired, esriFieldType.esriFieldTypeString) 'Data Type
            fields.Add(aField)
            aField = fields.Create("Origin", ApFramework9.ApFieldMustExist.apFMERequired, esriFieldType.esriFieldTypeString) 'Origin
            fields.Add(aField)

            '***********************Create DSSTSCatalog given the table names**********
            layer = apLayers.Create("DSSTSCATALOG", False, ApFramework9.ApLayerType.apLtGeneric, ApFramework9.ApLayerCreation.ApLayerCreationCreateNewLayer, , esriGeometryType.esriGeometryPoint)


            apLayers.Add(layer)
            'build fields 

            fields = layer.Fields
            aField = fields.Create("FeatureID", ApFramework9.ApFieldMustExist.apFMERequired, esriFieldType.esriFieldTypeString)
            fields.Add(aField)
            aField = fields.Create("DSSTSID", ApFramework9.ApFieldMustExist.apFMERequired, esriFieldType.esriFieldTypeString)
            fields.Add(aField)

            ' PathName receives the assembled "/A/B/C/D/E/F/" path, and A_Part to F_Part receive
            ' its six parts one by one.
            aField = fields.Create("PathName", ApFramework9.ApFieldMustExist.apFMERequired, esriFieldType.esriFieldTypeString)
            fields.Add(aField)
            aField = fields.Create("DSSFile", ApFramework9.ApFieldMustExist.apFMERequired, esriFieldType.esriFieldTypeString)
            fields.Add(aField)
            aField = fields.Create("A_Part", ApFramework9.ApFieldMustExist.apFMERequired, esriFieldType.esriFieldTypeString)
            fields.Add(aField)
            aField = fields.Create("B_Part", ApFramework9.ApFieldMustExist.apFMERequired, esriFieldType.esriFieldTypeString)
            fields.Add(aField)
            aField = fields.Create("C_Part", ApFramework9.ApFieldMustExist.apFMERequired, esriFieldType.esriFieldTypeString)
            fields.Add(aField)
            aField = fields.Create("D_Part", ApFramework9.ApFieldMustExist.apFMERequired, esriFieldType.esriFieldTypeString)
            fields.Add(aField)
            aField = fields.Create("E_Part", ApFramework9.ApFieldMustExist.apFMERequired, esriFieldType.esriFieldTypeString)
            fields.Add(aField)
            aField = fields.Create("F_Part", ApFramework9.ApFieldMustExist.apFMERequired, esriFieldType.esriFieldTypeString)
            fields.Add(aField)
            aField = fields.Create("sUnits", ApFramework9.ApFieldMustExist.apFMERequired, esriFieldType.esriFieldTypeString)
            fields.Add(aField)
            aField = fields.Create("sType", ApFramework9.ApFieldMustExist.apFMERequired, esriFieldType.esriFieldTypeString)
            fields.Add(aField)
            aField = fields.Create("sDType", ApFramework9.ApFieldMustExist.apFMERequired, esriFieldType.esriFieldTypeString)
            fields.Add(aField)
            aField = fields.Create("sBTime", ApFramework9.ApFieldMustExist.apFMERequired, esriFieldType.esriFieldTypeString)
            fields.Add(aField)


            ' Until the call below, aColl is only a bag of dialog settings keyed by resource
            ' strings. It is then replaced by the result, which holds the resolved layers at index
            ' 0 or an ApError at index 1.
            aColl = New ApFramework9.dCollection

            ' Each setting is stored under a key taken from the framework's resource strings,
            ' which is how the framework looks it up.
            aColl.Add(m_caption, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.TITLE))
            aColl.Add(ApConfigBasic.getAppPath() & ApConfig.helpFileName, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.HELPFILENAME))
            aColl.Add(m_helpTopic, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.HELPTOPIC))
            aColl.Add(1, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.VERIFY))
            aColl.Add(m_map.Name, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.MAPNAME))
            aColl.Add(ApConfig.configNodeName("ArcHydroTools.xml"), ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.CONFIGNODENAME))


            ' A Nothing result, or a result with no layers and an error object, stops the run
            ' before any edit takes place.
            aColl = ApConfig.apProgMgr.GetApLayersByCollection(apLayers, aColl)

            If aColl Is Nothing Then
                strError = "Problem with input themes.  Operation cancelled!"
                appErr = New ApplicationException(strError)

                Throw appErr
            End If

            ' Index 0 holds the resolved layers; when it is Nothing, index 1 may hold the error.
            layers = aColl.GetValue(0)

            If layers Is Nothing Then
                layerErr = aColl.GetValue(1)

                If Not layerErr Is Nothing Then
                    strError = "Problem with input themes.  Operation cancelled!"
                    ' The "not created" code only exits quietly; any other error is re-thrown with
                    ' its own text added in front.
                    If layerErr.Number <> ApFramework9.ApConstants.W_NOTCREATEDSUCESS Then
                        strError = layerErr.toString() & " " & strError

                        appErr = New ApplicationException(strError)
                        Throw appErr
                    End If
                    Exit Sub
                End If
            Else
                ' An empty but non-null layer collection is also treated as a failure.
                If layers.Count = 0 Then
                    strError = "Problem with input layers,Operation cancelled!"
                    appErr = New ApplicationException(strError)
                    Throw appErr
                End If
                If retCode <> ApFramework9.ApConstants.W_NOTCREATEDSUCESS Then
                    ' The success message appears only when the worker returns 0; a dialog cancel
                    ' returns W_NOTCREATEDSUCESS and shows nothing.
                    If silent = 0 Then
                        retCode = DSSExportPreparationWk(layers, m_caption)
                        If retCode = 0 Then MsgBox("Export to DSS successfully completed." & ControlChars.NewLine & ControlChars.NewLine & _
                                                "The DSS file was exported to " & m_dssFilePath & ".", MsgBoxStyle.Information, m_caption)
                    End If
                End If
            End If

        Catch ex As Exception
            ' Errors re-thrown by the worker, including a user cancel, end up here and are shown
            ' with this method's name as the box title.
            MsgBox(ex.Message, MsgBoxStyle.Information, "DSSExportPreparationWp")
        End Try

    End Sub

    ''' <summary>
    ''' Returns 0 on success and W_NOTCREATEDSUCESS when the dialog is cancelled. On failure it
    ''' rolls back the edit session and re-throws, so the caller sees the exception rather than a
    ''' code. It expects the four tagged layers from DSSExportPreparationWp.
    ''' </summary>
    Public Function DSSExportPreparationWk(ByVal apLayers As ApFramework9.ApLayers, ByVal title As String) As Long

        Dim pVirtualTable1 As ApFramework9.ApLayer
        Dim pVirtualTable2 As ApFramework9.ApLayer
        Dim pLayer As ApFramework9.ApLayer
        Dim pTSTable As ApFramework9.ApLayer
        Dim pCatalogLayer As ApFramework9.ApLayer
        Dim pTable As ITable
        Dim pFeatureClass As IFeatureClass

        Dim pFeatureLayer As IFeatureLayer
        Dim pStepProgressor As IStepProgressor
        Dim pCursor As IFeatureCursor

        Dim strFds As String
        Dim pFeature As IFeature
        Dim FileNameCol As Integer
        Dim iFileName As String
        Dim FIDCol As Integer
        Dim iBPart As String
        Dim iVariable As String
        Dim iCPart As String
        Dim iDPart As String
        Dim iEPart As String
        Dim iFPart As String
        Dim iSTypeCol As String
        Dim iSDTypeCol As String
        Dim iSBTimeCol As String
        Dim iSUnitsCol As String
        Dim dssFileField As String
        Dim sFIPART As String
        Dim dssTsIdCol As Integer
        Dim tVariable As String
        Dim sCount As Long
        Dim rowCount As Long
        Dim n As Integer
        Dim varname As String
        Dim tDataType As String
        Dim varDataType As String
        Dim varUnits As String
        Dim varDssFile As String
        Dim varInterval As String
        Dim varSDate As String
        Dim tPath As String
        Dim varPath As String
        Dim tFile As FileInfo
        Dim sFName As String
        Dim FrmDSSDialog As frmDSSExport
        Dim DSSFileName As String
        Dim sTSTypeID As Integer
        Dim sTypeName As String

        Dim appErr As ApplicationException
        Dim currentTime As DateTime
        Dim startTime As DateTime
        Dim retCode As Long
        Dim returnValue As ISelectionSet
        Dim bSubSet As Boolean
        Dim Row As IRow
        Dim tblCat As ITable
        Dim DSSType As clsWriteHMSDSS
        Dim status As String
        Dim currentBTime As DateTime
        Dim BTime As String
        Dim mStatusBar As IStatusBar

        Dim aFile As String
        Dim pDataset As IDataset
        Dim pFeatureWorkspace As IWorkspace
        Dim startedEdit As Boolean = False


        Try


            'Data entry for Table dbTSTable
            pVirtualTable1 = apLayers.GetApLayerByTagName("TSTABLE")
            pVirtualTable2 = apLayers.GetApLayerByTagName("TSTYPEINFO")
            ' Any export form still open from an earlier run is closed first, so the shared field
            ' points to one dialog at a time.
            If ApConfigHydro.FRM_DSSEXPORT IsNot Nothing Then
                ApConfigHydro.FRM_DSSEXPORT.Close()
            End If
            ' The default DSS path handed to the dialog is the .mxd path followed by the map name
            ' and ".dss".
            strFds = ApConfig.apProgMgr.pUtils.GetMxdPath(m_app) & ApConfig.apProgMgr.pMap.Name & ".dss"

            FrmDSSDialog = New frmDSSExport(pVirtualTable1, pVirtualTable2, strFds)
            ApConfigHydro.FRM_DSSEXPORT = FrmDSSDialog
            ApConfigHydro.FRM_DSSEXPORT.ShowDialog()

            ' If the shared form field was cleared while the dialog was open, the run is treated
            ' as a cancel.
            If ApConfigHydro.FRM_DSSEXPORT Is Nothing Then
                Return ApFramework9.ApConstants.W_NOTCREATEDSUCESS
            End If

            ApConfigHydro.FRM_DSSEXPORT = FrmDSSDialog
            'Determine if the cancel button was pressed
            If Not ApConfigHydro.FRM_DSSEXPORT.m_bOK Then
                DSSExportPreparationWk = ApFramework9.ApConstants.W_NOTCREATEDSUCESS
                ApConfigHydro.FRM_DSSEXPORT = Nothing
                Exit Function
            End If
            pLayer = apLayers.GetApLayerByTagName("TSLAYER")

            pFeatureLayer = pLayer.pLayer
            pFeatureClass = pFeatureLayer.FeatureClass

            ' Field indexes must be resolved against the feature class before the .index lookups
            ' below give real column positions.
            pLayer.Fields.UpdateFieldsIndex(pFeatureClass)
            ' Find the appropriate fields
            iFileName = pLayer.Fields.GetApFieldByTagName("Name").index
            ' HydroID is read from each feature and written to the catalog's FeatureID column.
            FIDCol = pLayer.Fields.GetApFieldByTagName("HydroID").index
            pTSTable = apLayers.GetApLayerByTagName("TSTABLE")

            m_timeSeriesTableName = pTSTable.Name
            pTable = pTSTable.pTable
            pCatalogLayer = apLayers.GetApLayerByTagName("DSSTSCATALOG")
            m_dssTypeTableName = pCatalogLayer.Name
            tblCat = pCatalogLayer.pTable
            ' Catalog column indexes are resolved against the catalog table, not the feature
            ' class.
            pCatalogLayer.Fields.UpdateFieldsIndex2(tblCat)

            ' The variable names do not follow the columns: iBPart holds B_Part, FileNameCol holds
            ' FeatureID and iVariable holds A_Part. These indexes are kept as strings and
            ' converted back to integers when used with Row.Value.
            iBPart = pCatalogLayer.Fields.GetApFieldByTagName("B_Part").index
            FileNameCol = pCatalogLayer.Fields.GetApFieldByTagName("FeatureID").index
            iVariable = pCatalogLayer.Fields.GetApFieldByTagName("A_Part").index
            iCPart = pCatalogLayer.Fields.GetApFieldByTagName("C_Part").index
            iDPart = pCatalogLayer.Fields.GetApFieldByTagName("D_Part").index
            iEPart = pCatalogLayer.Fields.GetApFieldByTagName("E_Part").index
            iFPart = pCatalogLayer.Fields.GetApFieldByTagName("F_Part").index
            iSTypeCol = pCatalogLayer.Fields.GetApFieldByTagName("sType").index
            iSDTypeCol = pCatalogLayer.Fields.GetApFieldByTagName("sDType").index
            iSBTimeCol = pCatalogLayer.Fields.GetApFieldByTagName("sBTime").index
            iSUnitsCol = pCatalogLayer.Fields.GetApFieldByTagName("sUnits").index
            dssFileField = pCatalogLayer.Fields.GetApFieldByTagName("DSSFile").index
            sFIPART = pCatalogLayer.Fields.GetApFieldByTagName("PathName").index
            dssTsIdCol = pCatalogLayer.Fields.GetApFieldByTagName("DSSTSID").index

            DSSFileName = FrmDSSDialog.txtDSSFile.Text



            If DSSFileName <> "" Then
                ' For example, if ParseFileName returns "Basin.dss", the A part becomes "Basin".
                DSSFileName = ParseFileName(DSSFileName)
                ' The ".dss" extension, in any case, is trimmed from the A part; the DSSFile
                ' column gets the file's name as given.
                If DSSFileName.EndsWith(".dss", StringComparison.OrdinalIgnoreCase) Then
                    DSSFileName = DSSFileName.Substring(0, DSSFileName.Length - 4)
                End If
                ' FileInfo.Name keeps the extension, so "C:\data\Basin.dss" gives "Basin.dss" for
                ' the DSSFile column. If the text box is empty, aFile stays Nothing.
                tFile = New FileInfo(FrmDSSDialog.txtDSSFile.Text)
                aFile = tFile.Name
            End If


            varPath = FrmDSSDialog.cboTSType.Text

            n = InStr(varPath, ":")
            ' Everything after ":" and the character that follows it becomes the C part: "TS:
            ' FLOW" has the colon at 3, so 4 characters are removed, leaving "FLOW". With no
            ' colon, InStr returns 0 and only the first character is removed.
            varDssFile = (FrmDSSDialog.cboTSType.Text).Remove(0, n + 1)
            varInterval = FrmDSSDialog.lblTimeInterval.Text
            varname = FrmDSSDialog.lblDataSource.Text
            varDataType = FrmDSSDialog.lblDataType.Text
            sTypeName = FrmDSSDialog.lblsDType.Text
            varUnits = FrmDSSDialog.lblUnits.Text
            m_dssFilePath = FrmDSSDialog.txtDSSFile.Text

            m_dSSFileName = aFile
            sTSTypeID = FrmDSSDialog.m_tsTypeID
            ' The combo text is converted to a DateTime implicitly; text that is not a date
            ' throws, and the catch block handles it.
            currentTime = FrmDSSDialog.cboStartDate.Text
            ' Builds text such as "5 March 2004, 14:7" for the gage file; the hour and minute are
            ' not zero-padded.
            varSDate = currentTime.Day & " " & MonthName(currentTime.Month) & " " & currentTime.Year & ", " & currentTime.Hour & ":" & currentTime.Minute

            currentBTime = FrmDSSDialog.cboEndDate.Text
            BTime = currentBTime.Day & " " & MonthName(currentBTime.Month) & " " & currentBTime.Year & ", " & currentBTime.Hour & ":" & currentBTime.Minute

            If Not IsDBNull(startTime) Then
                startTime = FrmDSSDialog.cboStartDate.Text
                ' The D part is the start date in upper case, for example 5 March 2004 becomes
                ' "05MAR2004" when the culture uses English month abbreviations.
                sFName = startTime.ToString("ddMMMyyyy").ToUpper
                ' 24-hour start time: 03:30 PM gives "1530", 09:30 AM "0930".
                tDataType = startTime.ToString("HHmm")
            Else
                MsgBox("Please specify a valid start date and time")
            End If


            'initiate a progress bar
            mStatusBar = m_app.StatusBar
            pStepProgressor = mStatusBar.ProgressBar
            Dim ipCancelTracker As ITrackCancel
            ipCancelTracker = New CancelTracker
            Dim strError As String
            ' Fills pCursor, sCount, returnValue and bSubSet for the TSLAYER features to process;
            ' a nonzero code stops the run before editing begins.
            retCode = m_apConfigHydro.GetSelectionFeatureLayer(pFeatureLayer, pCursor, sCount, returnValue, bSubSet)
            If retCode <> 0 Then
                strError = "Could not get the selection set for " & pLayer.Name & ",Operation cancelled!"
                appErr = New ApplicationException(strError)
                Throw appErr
            End If
            pStepProgressor.Show()
            ' The progress range is set only for more than one feature, and the stepping in the
            ' loop follows the same condition.
            If sCount > 1 Then
                pStepProgressor.MaxRange = sCount
                pStepProgressor.MinRange = 0
                pStepProgressor.Message = "Select HMS process for subbasin."
                pStepProgressor.StepValue = 1
                pStepProgressor.Position = 0
            End If
            m_mousecursor.SetCursor(2)
            'Set the workspace and start editing
            m_app.StatusBar.Message(0) = "Data input for DSSTSCatalog table."

            ' Editing happens in the workspace that holds the catalog table.
            pDataset = CType(tblCat, IDataset)

            pFeatureWorkspace = pDataset.Workspace
            m_theGDB = pFeatureWorkspace.PathName
            m_utilsGen.Try2RegisterAsVersioned(pDataset, True)

            ApConfig.Editor.StartEditing(pFeatureWorkspace)
            ' The flag is set once editing has started, so the catch block stops only a session
            ' this method started.
            startedEdit = True
            ApConfig.Editor.StartOperation()

            rowCount = 0 'reset the counter
            m_mousecursor.SetCursor(2)

            pFeature = pCursor.NextFeature
            ' One catalog row is created for each feature returned by the cursor.
            While Not pFeature Is Nothing
                rowCount = rowCount + 1
                ' When the cancel tracker reports a stop, the thrown exception sends control to
                ' the catch block, which stops editing without saving.
                If Not ipCancelTracker.Continue Then
                    strError = "Operation cancelled by the user!"
                    appErr = New ApplicationException(strError)
                    Throw appErr
                End If
                Row = tblCat.CreateRow()
                If Not IsDBNull(pFeature.Value(FIDCol)) Then
                    Row.Value(FileNameCol) = pFeature.Value(FIDCol)
                End If

                If Not IsDBNull(pFeature.Value(iFileName)) Then
                    Row.Value(iBPart) = pFeature.Value(iFileName)
                    ' tVariable is declared outside the loop, so a feature with a null Name reuses
                    ' the previous feature's value in the path; on the first feature it is Nothing
                    ' and adds nothing.
                    tVariable = pFeature.Value(iFileName)
                End If
                If Not IsDBNull(DSSFileName) Then
                    Row.Value(iVariable) = DSSFileName
                End If
                If Not IsDBNull(varDssFile) Then
                    Row.Value(iCPart) = varDssFile
                End If
                If Not IsDBNull(sFName) Then
                    Row.Value(iDPart) = sFName
                End If
                If Not IsDBNull(varInterval) Then
                    Row.Value(iEPart) = varInterval
                End If
                If Not IsDBNull(varname) Then
                    Row.Value(iFPart) = varname
                End If
                If Not IsDBNull(varDataType) Then
                    Row.Value(iSTypeCol) = varDataType
                End If
                If Not IsDBNull(sTypeName) Then
                    Row.Value(iSDTypeCol) = sTypeName
                End If
                If Not IsDBNull(tDataType) Then
                    Row.Value(iSBTimeCol) = tDataType
                End If
                If Not IsDBNull(varUnits) Then
                    Row.Value(iSUnitsCol) = varUnits
                End If

                If Not IsDBNull(aFile) Then
                    Row.Value(dssFileField) = aFile
                End If

                If Not IsDBNull(sTSTypeID) Then
                    Row.Value(dssTsIdCol) = sTSTypeID
                End If

                ' With A "Basin", name "Sub1", C "FLOW", D "05MAR2004", E "1HOUR" and F "OBS", the
                ' upper-cased path is "/BASIN/SUB1/FLOW/05MAR2004/1HOUR/OBS/".
                tPath = "/" + DSSFileName + "/" + tVariable + "/" + varDssFile + "/" + sFName + "/" + varInterval + "/" + varname + "/"

                tPath = tPath.ToUpper
                If Not IsDBNull(tPath) Then
                    Row.Value(sFIPART) = tPath
                End If
                ' Store writes the row inside the edit operation opened above; it is saved only
                ' when StopEditing(True) runs.
                Row.Store()

                pFeature = pCursor.NextFeature
                If sCount > 1 Then
                    pStepProgressor.Step()
                    pStepProgressor.Message = "Creating DSS table " & rowCount & ".. Hit Esc to Cancel"
                End If

            End While
            'free reference
            If Not pCursor Is Nothing Then
                ' The cursor is released before the edit session ends.
                Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
            ApConfig.Editor.StopOperation("")
            ' Saving here commits every catalog row before the DSS writer reads the catalog table.
            ApConfig.Editor.StopEditing(True) 'Save the results

            ' create new selection set that was deleted during the edit process
            If Not bSubSet Then
                m_apConfigHydro.ReAssignSelectionSet(m_map, pFeatureLayer _
                                    , returnValue)
            End If
            ' The writer reads the time series table and the catalog table just saved.
            DSSType = New clsWriteHMSDSS

            pStepProgressor.Hide()
            pStepProgressor.Message = "Creating DSS file..."

            ' The gage file is written only when WriteDSS reports success. Both receive the
            ' chosen file's full path, where the message below says the file was exported.
            If DSSType.WriteDSS(m_dssFilePath, pTable, tblCat) Then
                Call DSSType.GenerateGageFile(apLayers, m_dssFilePath, varSDate, BTime)
            End If

        Catch ex As Exception
            ' clean up & prep for error handling
            If Not ApConfig.Editor Is Nothing Then
                ' The session is stopped without saving only if this method started it and it is
                ' still editing, so rows from a failed or cancelled run are discarded.
                If startedEdit AndAlso ApConfig.Editor.EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateEditing Then
                    ApConfig.Editor.StopOperation("")
                    ApConfig.Editor.StopEditing(False)
                End If
            End If
            ' This value is not seen by the caller, because the rethrow below ends the function
            ' before it can return.
            DSSExportPreparationWk = 20003
            Throw ex
        Finally
            ' Runs on success, cancel and error alike, so the progress bar is always hidden and
            ' the view refreshed.
            If Not pStepProgressor Is Nothing Then
                pStepProgressor.Hide()
            End If


            'Clean up time, also clean up the common variables
            ' and the virtual table
            If Not m_activeview Is Nothing Then
                m_activeview.Refresh()
            End If

        End Try

        ' On the success path nothing has been assigned to the function name, so the function
        ' returns its default of 0.
        Return DSSExportPreparationWk

    End Function
End Class
