' Provides a dialog for choosing an application, one of its function nodes and one of that
' function's alternative configurations, then applying the choice at application level, map level
' or both. The caller runs init first, which fills the application list and selects an entry. That
' selection cascades through the SelectedIndexChanged handlers: the application's
' ApFunctionConfigs children fill the function list, and the chosen function's ApFunctionDatasets
' children fill the configuration list. Both lookups read the shared apProgMgr XML manager. OK
' passes the three selections and the level to CopyConfigNodes and then closes the form.
Imports VB = Microsoft.VisualBasic
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ADF
Imports ApUtilsNet9.ApNFunctions
Imports ApUtilsNet9.ApConfigBasic
Imports Microsoft.VisualBasic.ControlChars
Imports ApUtilsNet9.ApConfig

Public Class ApNFrmConfig
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' One tooltip instance is reused to show the XML path each list was filled from.
    ''' </summary>
    Dim pToolTip As New ToolTip
    Dim s As String
    ''' <summary>
    ''' Set while init fills the application list so that cboApplications_SelectedIndexChanged skips
    ''' its lookup during the fill.
    ''' </summary>
    Dim bLoading As Boolean = False
    ''' <summary>
    ''' Function name passed to init, used to preselect a function when the application node has no
    ''' ActiveNode attribute.
    ''' </summary>
    Dim sFunctionName As String

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    Private Sub cmdHelp_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdHelp.Click
        Dim sMsg As String
        sMsg = "Configuration will be applied to: " & vbNewLine & _
               "     (1) Application level = Update the application level configuration " & vbNewLine & _
               "     (2) Map [current MapFrame] level = Update the application level configuration " & vbNewLine & _
               "     (3) Application and Map = update both map and application's configurations." & vbNewLine & _
               "Applications - Name of the application node." & vbNewLine & _
               "Functions    - Name of the function that the configurations will be applied.  " & vbNewLine & _
               "  Only the functions with the alternative configurations available will appear." & vbNewLine & _
               "Configurations - list of the alternative configurations."
        ShowMsg(sMsg, VB.MsgBoxStyle.OkOnly + VB.MsgBoxStyle.DefaultButton1, "Set configuration to a function.", False, -1)
    End Sub

    Private Sub Cancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Cancel.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Copies the chosen configuration and closes the form whether or not the copy succeeds.
    ''' </summary>
    Private Sub cmdOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Dim lStart As Long = System.DateTime.Now.Ticks

        Try
            ' When either dependent list was disabled because nothing was found, nothing is copied
            ' and the form just closes.
            If cboFunctions.Enabled = False Or cboConfigs.Enabled = False Then
            Else
                Dim lCount As Integer
                Dim m_progMgr As ApFramework9.ApProgWorkMgr = apProgMgr
                Dim iLevel As Integer
                Dim sRes As String
                ' Maps list position to level number: index 0 gives 1 (Application), 1 gives 2
                ' (Map), 2 gives 3 (both). With no selection, iLevel keeps its default of 0.
                Select Case cboLevels.SelectedIndex
                    Case 0
                        iLevel = 1
                    Case 1
                        iLevel = 2
                    Case 2
                        iLevel = 3
                End Select
                ' The application name is passed as both the source and the target node.
                lCount = CopyConfigNodes(m_progMgr, cboApplications.Text, cboFunctions.Text, cboConfigs.Text, cboApplications.Text, iLevel, sRes)
                ' sRes is declared here without a value, so the status message appears only if
                ' CopyConfigNodes puts text into it.
                If sRes <> "" Then
                    apProgMgr.SetMsg("Configuration update is completed.")
                End If
            End If
        Catch ex As System.Exception
            ShowMsg(Me.GetType.ToString & ", " & ex.ToString, VB.MsgBoxStyle.OkOnly + VB.MsgBoxStyle.DefaultButton1, "", False, -1)
        End Try
        Me.Close()
    End Sub

    Private Sub ApNFrmConfig_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub


    ''' <summary>
    ''' Fills the application list and the level list and selects entries in both; the application
    ''' selection starts the cascade that fills the other lists. A ConfigLevel outside 1..3 falls
    ''' back to the Application level.
    ''' </summary>
    Public Sub init(Optional ByVal NodeName As String = "", _
                    Optional ByVal FunctionName As String = "", _
                    Optional ByVal Title As String = "Function Configurations", _
                    Optional ByVal ConfigLevel As Integer = 1)
        Dim lStart As Long = System.DateTime.Now.Ticks

        Try
            ' Suppresses the application handler while items are added one by one.
            bLoading = True
            Dim lCount As Integer
            sFunctionName = FunctionName
            Dim aryList As ArrayList
            ' An explicitly empty Title is replaced, as the default would be.
            If Title = "" Then Title = "Function Configurations."
            Me.Text = Title
            aryList = GetApplicationNames()
            cboApplications.Items.Clear()
            For lCount = 0 To aryList.Count - 1
                cboApplications.Items.Add(aryList(lCount))
            Next lCount

            ' Cleared before the selection below, so the selection change runs the full function
            ' lookup.
            bLoading = False
            If NodeName <> "" Then
                ' With a NodeName, cboSetText looks that name up in the list; otherwise the first
                ' application is selected. If the application list is empty, index 0 is out of
                ' range and the catch shows the error.
                ApFunctions.cboSetText(cboApplications, NodeName, False, False, False)
            Else
                cboApplications.SelectedIndex = 0
            End If

            cboLevels.Items.Clear()
            cboLevels.Items.Add("Application")
            cboLevels.Items.Add("Map")
            cboLevels.Items.Add("Both Application and Map")
            ' Example: ConfigLevel 2 selects index 1, "Map"; ConfigLevel 0 or 4 selects index 0.
            If ConfigLevel >= 1 And ConfigLevel <= 3 Then
                cboLevels.SelectedIndex = ConfigLevel - 1
            Else
                cboLevels.SelectedIndex = 0
            End If

        Catch ex As System.Exception
            ShowMsg(Me.GetType.ToString & ", " & ex.ToString, VB.MsgBoxStyle.OkOnly + VB.MsgBoxStyle.DefaultButton1, "", False, -1)
            bLoading = False
        Finally
            ' Guarantees the flag is cleared even when an exception escapes the fill.
            bLoading = False
        End Try
    End Sub

    Private Sub cboApplications_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboApplications.SelectedIndexChanged
        Dim lStart As Long = System.DateTime.Now.Ticks

        ' Skips the lookup while init is still adding applications.
        If bLoading = True Then
            'Ignore
        Else
            Try
                Dim node As ApFramework9.ApProgWorkMgr = apProgMgr
                Dim pAppNode, pChildNode As MSXML2.IXMLDOMNode
                Dim sSearchString, sName, sActiveNode As String
                Dim pNodeList As MSXML2.IXMLDOMNodeList
                ' Builds the node path from the root resource string, the selected application
                ' name, K_ProgParams and ApFunctionConfigs, with AddSlash called before and after
                ' the application name.
                sSearchString = node.GetResString(apKey.ROOTNODE)
                sSearchString = AddSlash(sSearchString, "/")
                sSearchString += cboApplications.Text
                sSearchString = AddSlash(sSearchString, "/")
                sSearchString = sSearchString & K_ProgParams & "/" & "ApFunctionConfigs"

                'Retrieve the node
                pAppNode = apProgMgr.pXMLMgr.GetNodeByName(sSearchString)
                pNodeList = pAppNode.childNodes

                cboFunctions.Items.Clear()
                ' The application node's ActiveNode attribute takes precedence; the name given to
                ' init is used only when that attribute is empty.
                sActiveNode = node.pXMLMgr.GetAttributeValue(pAppNode, "ActiveNode")
                If sActiveNode = "" Then sActiveNode = sFunctionName
                If Not pNodeList Is Nothing Then
                    If pNodeList.length > 0 Then
                        Dim nCount As Integer
                        For nCount = 0 To pNodeList.length - 1
                            pChildNode = pNodeList.item(nCount)
                            ' Each child is listed under the value of its name attribute, whose
                            ' attribute name comes from the apKey.NAME resource.
                            sName = node.pXMLMgr.GetAttributeValue(pChildNode, apProgMgr.GetResString(apKey.NAME))
                            cboFunctions.Items.Add(sName)
                        Next nCount
                        If cboFunctions.Items.Count > 0 Then
                            bLoading = False
                            ' The test is on sActiveNode, which falls back to the name passed to
                            ' init; with neither, the first function is selected.
                            If sActiveNode <> "" Then
                                ' The function selection fires cboFunctions_SelectedIndexChanged,
                                ' which fills the configuration list for that function.
                                ApFunctions.cboSetText(cboFunctions, sActiveNode, False, False, False)
                            Else
                                cboFunctions.SelectedIndex = 0
                            End If
                        End If
                        ' The tooltip shows the XML path the functions were read from.
                        pToolTip.SetToolTip(cboFunctions, sSearchString)
                        cboFunctions.Enabled = True
                    Else
                        ' A node with no children disables both dependent lists, which makes OK
                        ' close without copying.
                        cboFunctions.Text = "No function configurations exist."
                        cboFunctions.Enabled = False
                        cboConfigs.Items.Clear()
                        cboConfigs.Text = "No dataset configurations exist."
                        cboConfigs.Enabled = False
                    End If
                Else
                    cboFunctions.Items.Clear()
                    cboFunctions.Text = "No function configurations exist."
                    cboFunctions.Enabled = False
                    cboConfigs.Items.Clear()
                    cboConfigs.Text = "No dataset configurations exist."
                    cboConfigs.Enabled = False
                End If

            Catch ex As System.Exception
                ' Any exception during the lookup or the fill gives the same disabled state as
                ' finding no functions.
                cboFunctions.Items.Clear()
                cboFunctions.Text = "No function configurations exist."
                cboFunctions.Enabled = False
                cboConfigs.Items.Clear()
                cboConfigs.Text = "No dataset configurations exist."
                cboConfigs.Enabled = False
            Finally
                bLoading = False
            End Try
        End If
    End Sub

    Private Sub cboApplications_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboApplications.Click

    End Sub

    ''' <summary>
    ''' Not guarded by bLoading, so it runs on every function selection, including the one made by
    ''' the application handler.
    ''' </summary>
    Private Sub cboFunctions_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboFunctions.SelectedIndexChanged
        Dim lStart As Long = System.DateTime.Now.Ticks

        Try
            Dim node As ApFramework9.ApProgWorkMgr = apProgMgr
            Dim pAppNode, pChildNode As MSXML2.IXMLDOMNode
            Dim sSearchString, sName, sActiveNode As String
            Dim pNodeList As MSXML2.IXMLDOMNodeList
            sSearchString = node.GetResString(apKey.ROOTNODE)
            sSearchString = AddSlash(sSearchString, "/")
            sSearchString += cboApplications.Text
            sSearchString = AddSlash(sSearchString, "/")
            ' Extends the application path with a predicate that selects the ApFunctionConfig
            ' whose name attribute equals the selected function, then descends to its
            ' ApFunctionDatasets node. K_AttrStart and K_AttrEnd wrap the name test.
            sSearchString = sSearchString & K_ProgParams & "/ApFunctionConfigs/ApFunctionConfig" & _
                                ApNConfig.K_AttrStart & node.GetResString(apKey.NAME) & _
                                "='" & cboFunctions.Text & ApNConfig.K_AttrEnd & "/ApFunctionDatasets"

            'Retrieve the node
            pAppNode = apProgMgr.pXMLMgr.GetNodeByName(sSearchString)
            ' An ActiveNode attribute on ApFunctionDatasets preselects that configuration; without
            ' it, the first configuration is selected.
            sActiveNode = node.pXMLMgr.GetAttributeValue(pAppNode, "ActiveNode")
            pNodeList = pAppNode.childNodes
            cboConfigs.Items.Clear()
            If Not pNodeList Is Nothing Then
                ' A node with zero children leaves the list cleared but does not change its
                ' Enabled state or text.
                If pNodeList.length > 0 Then
                    Dim nCount As Integer
                    For nCount = 0 To pNodeList.length - 1
                        pChildNode = pNodeList.item(nCount)
                        sName = apProgMgr.pXMLMgr.GetAttributeValue(pChildNode, apProgMgr.GetResString(apKey.NAME))
                        cboConfigs.Items.Add(sName)
                    Next nCount
                    If cboConfigs.Items.Count > 0 Then
                        If sActiveNode <> "" Then
                            ApFunctions.cboSetText(cboConfigs, sActiveNode, False, False, False)
                        Else
                            cboConfigs.SelectedIndex = 0
                        End If
                    End If
                    pToolTip.SetToolTip(cboConfigs, sSearchString)
                    cboConfigs.Enabled = True
                End If
            Else
                cboConfigs.Items.Clear()
                cboConfigs.Text = "No dataset configurations exist."
                cboConfigs.Enabled = False
            End If

        Catch ex As System.Exception
            ' Any exception, for example during the node lookup, disables the configuration list,
            ' and OK will then skip the copy.
            cboConfigs.Items.Clear()
            cboConfigs.Text = "No dataset configurations exist."
            cboConfigs.Enabled = False
        End Try
    End Sub
End Class
