' Provides an ArcMap command that exports layer data to Excel using settings from the
' ExportToExcel function node of the XML configuration. OnCreate stores the application hook,
' builds the ApNConfig and sets the caption. OnClick finds the configuration node and reads the
' export parameters into a Hashtable. It then builds the ApLayers collection, lets FindLayers
' attach real data to each layer, and passes layers and parameters to
' ApNFunctions.ExportApLayers2Excel. m_ConfigNodeName and m_helpTopic are set in OnClick and then
' read by FindLayers, so FindLayers depends on OnClick having run first.
Option Strict Off
Option Explicit On

Imports System
Imports System.Runtime.InteropServices
Imports System.Runtime.CompilerServices

Imports MSXML2

Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.ArcMapUI

Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Utility.BaseClasses

Imports System.Collections

Imports ApFramework9

Imports ApUtilsNet9.ApNFunctions
Imports ApUtilsNet9.ApNConfig

''' <summary>
''' The Guid attribute gives the command its fixed COM identity. ClassInterfaceType.None stops COM
''' from generating a class interface, so only the implemented interfaces are exposed.
''' </summary>
<Guid("39B7CBA4-F86E-41EC-B369-29189DDFE913"), _
ClassInterface(ClassInterfaceType.None)> _
Public Class ApNExportToExcel
    Inherits ESRI.ArcGIS.Utility.BaseClasses.BaseCommand

    ''' <summary>
    ''' Matches the Guid attribute on the class, so the two values must be changed together.
    ''' </summary>
    Public Const ClassId As String = "39B7CBA4-F86E-41EC-B369-29189DDFE913"
    Public Const InterfaceId As String = "C335C1D0-1158-4551-B183-FA09466AF12E"
    Public Const EventsId As String = "38183AAD-D554-4FF3-B82E-3351907F27E3"

    'local variables
    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeview As IActiveView
    Private m_apnConfig As ApNConfig
    Private m_helpTopic As String
    ''' <summary>
    ''' Empty until the first OnClick resolves it. Later clicks reuse the stored name and skip the
    ''' TARGETCONFIG lookup.
    ''' </summary>
    Private m_ConfigNodeName As String
    ''' <summary>
    ''' Scratch value reused for every parameter read in OnClick; after that run it holds the help
    ''' topic.
    ''' </summary>
    Private sParam As String

    Public Sub New()
        MyBase.New()

    End Sub

    ''' <summary>
    ''' hBitmap is never assigned, so this always returns 0.
    ''' </summary>
    Public Overrides ReadOnly Property Bitmap() As Integer
        Get
            Dim hBitmap As Integer
            Return hBitmap
        End Get
    End Property

    Public Overrides ReadOnly Property Caption() As String
        Get
            Return MyBase.m_caption
        End Get
    End Property

    Public Overrides ReadOnly Property Category() As String
        Get
            Return ApNConfig.K_ApCatName
        End Get
    End Property

    ''' <summary>
    ''' isChecked is never assigned, so the command is never shown as checked.
    ''' </summary>
    Public Overrides ReadOnly Property Checked() As Boolean
        Get
            Dim isChecked As Boolean
            Return isChecked  'False
        End Get
    End Property

    ''' <summary>
    ''' Always True, so the command is enabled whatever the document state.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Dim isEnabled As Boolean = True

            Return isEnabled
        End Get
    End Property

    Public Overrides Sub OnClick()

        Dim startTime As Long


        startTime = Date.Now.Ticks

        Try
            Dim xNode As MSXML2.IXMLDOMNode             ' prog node
            Dim pField As ApFramework9.ApField
            Dim pApLayer As ApFramework9.ApLayer
            Dim pApLayers As ApFramework9.ApLayers
            Dim Param As Collections.Hashtable

            With ApConfig.apProgMgr
                If m_ConfigNodeName = "" Then
                    ' Check for target config in config.xml for this function,
                    '-------------------------------------------------------------------
                    Dim functionNode As MSXML2.IXMLDOMNode
                    ' The function node under the main config node, used as a template if the
                    ' target config lacks its own copy.
                    functionNode = .GetFunctionNode(ApConfig.configNodeName, _
                        ApNConfig.FUN_ExportToExcel, "")
                    m_ConfigNodeName = .GetFunctionParam(ApConfig.configNodeName, _
                        ApNConfig.FUN_ExportToExcel, "TARGETCONFIG", "")

                    ' GetFunctionParam modifies ConfigNodeName based on node Target signature

                    If m_ConfigNodeName = "" Then m_ConfigNodeName = ApConfig.configNodeName
                    xNode = .GetFunctionNode(m_ConfigNodeName, ApNConfig.FUN_ExportToExcel, "")
                    ' When the target config has no ExportToExcel node but the main config does, a
                    ' deep clone (cloneNode(True) copies all descendants) is appended under the
                    ' target's APFUNCTIONS node. This lets the parameter reads below find their
                    ' values under m_ConfigNodeName.
                    If xNode Is Nothing AndAlso Not functionNode Is Nothing Then
                        'Next add new config node to the main config node
                        '-------------------------------------------------------------------
                        xNode = .GetProgramParamNode(m_ConfigNodeName, .GetResString(ApKeyConstants.APFUNCTIONS), "")
                        xNode = xNode.appendChild(functionNode.cloneNode(True))
                    End If
                Else
                    ' On later clicks the node is looked up directly under the stored config name.
                    If xNode Is Nothing Then
                        'Check for function node using ConfigNodeName
                        '-------------------------------------------------------------------
                        xNode = .GetFunctionNode(m_ConfigNodeName, ApNConfig.FUN_ExportToExcel, "")

                    End If
                End If

                ' Config-driven branch: every parameter is read with an empty-string default, so a
                ' missing setting is stored as "". Hashtable.Add throws on a repeated key, so each
                ' key is added only once.
                If Not xNode Is Nothing Then
                    'Next get required Params for this Function
                    '-------------------------------------------------------------------
                    Param = New Collections.Hashtable

                    sParam = .GetFunctionParam(m_ConfigNodeName, _
                            ApNConfig.FUN_ExportToExcel, ApNConfig.K_ExcelFileLocation, "")
                    Param.Add(ApNConfig.K_ExcelFileLocation, sParam)

                    sParam = .GetFunctionParam(m_ConfigNodeName, _
                            ApNConfig.FUN_ExportToExcel, ApNConfig.K_ExcelWorksheet, "")
                    Param.Add(ApNConfig.K_ExcelWorksheet, sParam)

                    sParam = .GetFunctionParam(m_ConfigNodeName, _
                            ApNConfig.FUN_ExportToExcel, ApNConfig.K_ExportFieldName, "")
                    Param.Add(ApNConfig.K_ExportFieldName, sParam)

                    sParam = .GetFunctionParam(m_ConfigNodeName, _
                            ApNConfig.FUN_ExportToExcel, ApNConfig.K_FldAsRow, "")
                    Param.Add(ApNConfig.K_FldAsRow, sParam)

                    sParam = .GetFunctionParam(m_ConfigNodeName, _
                            ApNConfig.FUN_ExportToExcel, ApNConfig.K_ExcelVisible, "")
                    Param.Add(ApNConfig.K_ExcelVisible, sParam)

                    sParam = .GetFunctionParam(m_ConfigNodeName, _
                            ApNConfig.FUN_ExportToExcel, ApNConfig.K_DoSaveAs, "")
                    Param.Add(ApNConfig.K_DoSaveAs, sParam)

                    sParam = .GetFunctionParam(m_ConfigNodeName, _
                            ApNConfig.FUN_ExportToExcel, ApNConfig.K_Code2Run, "")
                    Param.Add(ApNConfig.K_Code2Run, sParam)


                    sParam = .GetFunctionParam(m_ConfigNodeName, _
                        ApNConfig.FUN_ExportToExcel, .GetResString(ApKeyConstants.HELPTOPIC), "")
                    ' With no help topic configured, the caption ("Export To Excel") is used as
                    ' the topic.
                    If sParam = "" Then sParam = m_caption

                    ' Collect all ApLayers used for export
                    '-------------------------------------------------------------------
                    Dim LayersNode As MSXML2.IXMLDOMNode

                    ' Kept in a field because FindLayers passes it on to the layer lookup.
                    m_helpTopic = sParam

                    Param.Add(.GetResString(ApKeyConstants.HELPTOPIC), m_helpTopic)


                    ' The layers node under the function node lists the layers to export.
                    ' GetApLayers builds the collection from it, keyed by the "TagName" attribute.
                    LayersNode = .GetFunctionParamNode(m_ConfigNodeName, ApNConfig.FUN_ExportToExcel, .GetResString(ApKeyConstants.LAYERSNODE), "")

                    pApLayers = .GetApLayers(LayersNode, "TagName")


                Else
                    'Since there is no function node in Config for this function
                    'then set all params for this function
                    '====================================================
                    Param = Nothing

                    'There is no config node. Create layer to Param ApLayers
                    '----------------------------------------------------------------------------

                    pApLayers = New ApFramework9.ApLayers

                    'The ApFramework9.ApLayer generator is the preferred layer object creation method because it
                    '  synchronizes ApLayers with ArcMap Layers, ArcCatalog layers and Layer Files
                    With pApLayers

                        ' Create the layer to export with Description="Layer to export"
                        pApLayer = .Create("Export2Excel", True, ApFramework9.ApLayerType.apVector, _
                            CType(0, ApFramework9.ApLayerCreation), Nothing, _
                            ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryAny, _
                            ESRI.ArcGIS.Geodatabase.esriFeatureType.esriFTSimple, _
                            False, "", "Layer to export", "", "", _
                            CType(0, ApFramework9.ApHas), CType(0, ApFramework9.ApHas), "", True)

                        ' The default layer carries RECINDEX=1 as its only extra parameter, since
                        ' there is no config to supply others.
                        pApLayer.AdditionalParams = "RECINDEX=1"

                        ' Stored under its own TagName, the same key style the config branch uses.
                        .Add(pApLayer, pApLayer.TagName)

                    End With
                End If

                ' Every layer, whether from config or the default, is marked as input. Each field
                ' gets MustExist set to 2 and Required cleared before FindLayers resolves the
                ' layers.
                For Each pApLayer In pApLayers
                    pApLayer.ForInput = True

                    For Each pField In pApLayer.Fields
                        pField.MustExist = 2
                        pField.Required = False
                    Next
                Next

            End With

            ' Find the Ap layers with a tagname and assign a featureclass  to each Ap layer
            '===========================================================================
            Dim iStat As Integer
            ' A nonzero status leaves the Try block without a message, because FindLayers has
            ' already discarded the error text. The export is then skipped.
            iStat = FindLayers(pApLayers)
            If iStat <> 0 Then
                Exit Try

            End If

            ' In the default branch Param is Nothing, so the export routine receives no parameter
            ' table.
            ApNFunctions.ExportApLayers2Excel(pApLayers, Param)

        Catch ex As Exception
            ' Any exception raised during resolution or export is shown to the user, titled with
            ' the command caption.
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, MyBase.m_caption)
        End Try

        Exit Sub    ' All done

    End Sub

    ''' <summary>
    ''' The hook is the hosting application. The ApNConfig built here loads ApNConfig.xml, creates a
    ''' log with the "ApN" prefix and sets up the shared configuration that OnClick reads through
    ''' ApConfig.apProgMgr.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)

        m_app = hook
        m_apnConfig = New ApNConfig(m_app, True, "ApN")

        MyBase.m_caption = "Export To Excel"   ' localizable text 

    End Sub

    ''' <summary>
    ''' Resolves the layers and replaces the caller's collection through ByRef. Returns 0 on success
    ''' and 2 on any failure.
    ''' </summary>
    Private Function FindLayers(ByRef cApLayers As ApFramework9.ApLayers) As Integer
        ' If function completes normally returns 0
        ' If function fails returns >= 1


        Dim ApHashErrors As ApFramework9.dCollection        ' On error collection of ApErrors
        Dim aColl As ApFramework9.dCollection               ' returns collection of function parameters
        Dim iDebug As Integer


        FindLayers = 0                              ' Init to no error code

        Try

            'check if ApLayers collection
            '------------------------------------------------------------------------
            With ApConfig.apProgMgr
                iDebug = IIf(.iProgDebug = 0, 0, 1)

                ' Initialize return dCollection
                aColl = New dCollection
                ' Options are keyed by resource strings: title, help file, help topic, verify flag
                ' (1), current map name and the config node chosen in OnClick.
                aColl.Add(MyBase.m_caption, .GetResString(ApKeyConstants.TITLE))
                aColl.Add(ApConfig.helpFileName, .GetResString(ApKeyConstants.HELPFILENAME))
                aColl.Add(m_helpTopic, .GetResString(ApKeyConstants.HELPTOPIC))
                aColl.Add(1, .GetResString(ApKeyConstants.VERIFY))
                aColl.Add(.pMap.Name, .GetResString(ApKeyConstants.MAPNAME))
                aColl.Add(m_ConfigNodeName, .GetResString(ApKeyConstants.CONFIGNODENAME))

                ' In the returned dCollection, item 0 holds the resolved ApLayers and item 1 holds
                ' an ApError when resolution fails.
                ApHashErrors = .GetApLayersByCollection(cApLayers, aColl)

                ' dCollection.GetValue(Key) returns a pApLayers
                cApLayers = CType(ApHashErrors.GetValue(0), ApFramework9.ApLayers)

                ' A missing layer collection is turned into an exception carrying the ApError
                ' description, or an empty message when there is no ApError.
                If cApLayers Is Nothing Then
                    Dim pApError As ApFramework9.ApError
                    pApError = CType(ApHashErrors.GetValue(1), ApFramework9.ApError)
                    If Not pApError Is Nothing Then
                        ' Check to see if error in  ApHashErrors item 1
                        '------------------------------------------------------------------------
                        Throw New ApplicationException(pApError.Description)
                    Else
                        Throw New ApplicationException("")
                    End If
                End If
            End With
        Catch ex As Exception
            ' Every exception, including those thrown above, is caught here and turned into status
            ' 2, so its message never reaches the user.
            FindLayers = 2
        End Try

    End Function


End Class 'ApNExportToExcel
