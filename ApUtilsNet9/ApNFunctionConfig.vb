' An ArcMap command that opens a modal dialog for configuring function parameters. OnCreate keeps
' the application hook and builds an ApNConfig from it. OnClick creates the dialog, initializes it
' with fixed names and a numeric argument, shows it, and always disposes it, reporting any
' exception through ApConfigBasic.ShowMsg.
Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS.Utility.BaseClasses
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports System.Runtime.InteropServices

''' <summary>
''' These three GUIDs must stay identical to the constants in the COM GUIDs region.
''' </summary>
<ComClass("E16B68EC-3647-4D83-881A-A3774E7EBDA4", "3D7BE082-F207-4F1B-B588-6BEE2416B174", "5A00623C-2455-46AA-B466-E527B16D562B")> _
Public Class ApNFunctionConfig
    Inherits BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "E16B68EC-3647-4D83-881A-A3774E7EBDA4"
    Public Const InterfaceId As String = "3D7BE082-F207-4F1B-B588-6BEE2416B174"
    Public Const EventsId As String = "5A00623C-2455-46AA-B466-E527B16D562B"
#End Region

    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeview As IActiveView
    Private m_apnConfig As ApNConfig
    Private m_helpTopic As String

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' The empty getter returns the default 0.
    ''' </summary>
    Public Overrides ReadOnly Property Bitmap() As Integer
        Get

        End Get
    End Property
    Public Overrides ReadOnly Property Caption() As String
        Get
            Caption = "Configure Function Parameters"
        End Get
    End Property

    Public Overrides ReadOnly Property Category() As String
        Get
            Category = "ApUtilsNet"
        End Get
    End Property

    Public Overrides ReadOnly Property Checked() As Boolean
        Get

        End Get
    End Property
    ''' <summary>
    ''' The command is enabled at all times, whatever the map or document state.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Enabled = True
        End Get
    End Property

    Public Overrides Sub OnClick()
        Dim frmConf As ApNFrmConfig
        Try
            frmConf = New ApNFrmConfig
            frmConf.init("HydroConfig", "DFHARBB-Application", "Function Configurations", 2)
            frmConf.ShowDialog()
        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApNFunctionConfig.Click: " & ex.ToString, MsgBoxStyle.OkOnly, "", False, -1L)
        Finally
            ' The Nothing check covers a failure in the constructor, where frmConf was never
            ' assigned.
            If Not frmConf Is Nothing Then frmConf.Dispose()
            frmConf = Nothing
        End Try
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        ' With Option Strict Off, the hook is converted to IApplication at run time.
        Me.m_app = hook
        Me.m_apnConfig = New ApNConfig(m_app, True, "ApN")
    End Sub

End Class
