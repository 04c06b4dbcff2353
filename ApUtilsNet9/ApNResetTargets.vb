' Provides an ArcMap command that resets target locations for one application, or for every
' application, picked by the user from a list. OnCreate keeps the hosting application, which
' OnClick later passes to the list prompt and to ApNFunctions.ResetDefaultLocation. The last
' choice is kept in sLastConfig across clicks and handed to the prompt on the next one.
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.esriSystem
Imports System.Data.OleDb
Imports ESRI.ArcGIS.Utility.BaseClasses

<System.Runtime.InteropServices.Guid("A1E53D8F-3CCC-442D-B9F3-F309B5195684")> _
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
Public Class ApNResetTargets : Inherits BaseCommand

    Private m_app As IApplication
    Private m_apnConfig As ApNConfig
    Private m_helpTopic As String
    Private m_ConfigNodeName As String
    Dim s As String
    ''' <summary>
    ''' Empty until the first successful reset; after that it holds the name chosen last, which may
    ''' be "All Applications".
    ''' </summary>
    Dim sLastConfig As String = ""

#Region "COM GUIDs"
    Public Const ClassId As String = "A1E53D8F-3CCC-442D-B9F3-F309B5195684"
    Public Const InterfaceId As String = "A5C1F135-BF3C-4362-BE25-E98DB2D5A8EE"
    Public Const EventsId As String = "4AA2199A-8682-4FA2-A5E6-312A73251C68"
#End Region

    Public Overrides Sub OnCreate(ByVal hook As Object)

        m_app = CType(hook, IApplication)
        m_apnConfig = New ApNConfig(m_app, True, "ApN")

    End Sub

    Public Overrides Sub OnClick()
        Try

            Dim lstConfig As ArrayList = ApConfig.GetApplicationNames()

            ' With no application names the command does nothing and shows no prompt.
            If lstConfig.Count > 0 Then

                ' A pseudo-entry is appended after the real names so that all of them can be reset
                ' in one step.
                lstConfig.Add("All Applications")

                Dim sAppName As String = ApNFunctions.GetInputFromList(lstConfig, "Select an application to reset target locations", m_app, sLastConfig)
                If Not Trim(sAppName) = "" Then

                    ' CStr turns the Boolean into "True" or "False", and the If converts that
                    ' back, so this branch runs only for the exact text "All Applications".
                    If Trim(CStr(sAppName.Equals("All Applications"))) Then

                        ' The pseudo-entry is removed again so the list passed on holds only names
                        ' from GetApplicationNames, while sAppName still reads "All Applications".
                        lstConfig.Remove("All Applications")
                        ApNFunctions.ResetDefaultLocation(m_app, ApConfig.apProgMgr, sAppName, lstConfig)
                    Else
                        ApNFunctions.ResetDefaultLocation(m_app, ApConfig.apProgMgr, sAppName, Nothing)
                    End If

                    sLastConfig = sAppName
                    ApConfigBasic.ShowMsg("Target Locations for " & sAppName & " have been reset.", MsgBoxStyle.OkOnly, "Reset Target Locations", False, -1L)

                End If


            End If

        Catch ex As Exception
            ' Any failure from the prompt or the reset is shown with the full exception text
            ' instead of reaching the host.
            ApConfigBasic.ShowMsg("ApNResetTarget.Click: " & ex.ToString, MsgBoxStyle.OkOnly, "", False, -1L)
        End Try
    End Sub

    Public Overrides ReadOnly Property Category() As String
        Get
            Return "ApUtilsNet"
        End Get
    End Property

    Public Overrides ReadOnly Property Message() As String
        Get
            Return "Reset target locations of a selected application."
        End Get
    End Property

    Public Overrides ReadOnly Property Tooltip() As String
        Get
            Return "Reset target locations."
        End Get
    End Property

    Public Overrides ReadOnly Property Caption() As String
        Get
            Return "Reset Target Locations"
        End Get
    End Property
End Class
