Option Strict Off
Option Explicit On
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.AnalysisUI


''' <summary>
''' The three GUIDs in this attribute must stay identical to the constants below, because COM
''' registration uses them as the class, interface and events identities.
''' </summary>
<ComClass("5149903c-7ccb-4e10-9919-d58f1f8f97d5", "06e3b661-2d4d-4d69-be6c-8a3c1da49c13", "c9fca23d-32a8-4ff7-a6b6-a0580740a95e")>
Public NotInheritable Class ApCreateIDTable
    Inherits BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "5149903c-7ccb-4e10-9919-d58f1f8f97d5"
    Public Const InterfaceId As String = "06e3b661-2d4d-4d69-be6c-8a3c1da49c13"
    Public Const EventsId As String = "c9fca23d-32a8-4ff7-a6b6-a0580740a95e"
#End Region

#Region "COM Registration Function(s)"
    <ComRegisterFunction(), ComVisible(False)> _
    Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunction(), ComVisible(False)> _
    Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub

    ''' <summary>
    ''' Registers the class's CLSID key in the MxCommands component category, so ArcMap lists this
    ''' command; unregistration removes the same key.
    ''' </summary>
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)

    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)

    End Sub

#End Region

    ''' <summary>
    ''' m_application and m_app both receive the same hook object in OnCreate.
    ''' </summary>
    Private m_application As IApplication
    Private m_app As IApplication = Nothing
    Private m_doc As IMxDocument = Nothing
    Private m_map As IMap = Nothing
    Private m_activeview As IActiveView = Nothing
    Private m_apnConfig As ApNConfig
    Private m_helpTopic As String
    Private m_ConfigNodeName As String


    Public Sub New()
        MyBase.New()
        m_category = ""  'localize text if needed
        m_caption = "CreateIDTable"
        m_message = "Create Unique IDTable"
        m_toolTip = "Create Unique IDTable"
        m_name = "" 'unique id, non-localizable (e.g. "MyCategory_MyCommand")

        ' A missing bitmap resource is only traced, and the command still works without an icon.
        Try
            'load optional bitmap resource having name same as class name
            Dim bitmapResourceName As String = Me.GetType().Name + ".bmp"
            m_bitmap = New System.Drawing.Bitmap(Me.GetType(), bitmapResourceName)
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.Message, "Invalid Bitmap")
        End Try

    End Sub

    ''' <summary>
    ''' Runs when the framework creates the command; with a Nothing hook nothing is set, and OnClick
    ''' would then fail on m_app.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        If Not hook Is Nothing Then
            m_application = CType(hook, IApplication)

            'Disable if it is not ArcMap
            If TypeOf hook Is IMxApplication Then
                m_enabled = True
            Else
                m_enabled = False
            End If
            m_app = hook
            m_apnConfig = New ApNConfig(m_app, True, "ApN")
            m_caption = "CreateIDTable"

        End If
    End Sub

    ''' <summary>
    ''' Reads the focus map of the current document and passes its name to ApConfig.CreateIDTable
    ''' with the "HydroConfig" argument. Any text that call writes into sIgnore is shown to the user
    ''' afterwards.
    ''' </summary>
    Public Overrides Sub OnClick()
        m_doc = m_app.Document
        m_map = m_doc.FocusMap
        Dim bRet As Boolean
        Dim sIgnore As String = ""
        bRet = ApConfig.CreateIDTable(sIgnore, "HydroConfig", m_map.Name)
        If sIgnore <> "" Then MsgBox(sIgnore)
        If bRet Then
        End If
    End Sub

End Class
