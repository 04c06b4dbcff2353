Public Class frmSelectSources
    ''' <summary>
    ''' m_sourceDescList maps source ID to description and m_sourceValueList maps description to ID.
    ''' The handlers look up list box text in these, so both must hold the same sources as the list
    ''' boxes.
    ''' </summary>
    Public m_sourceDescList As New System.Collections.SortedList    ' contributors description list
    Public m_sourceValueList As New System.Collections.SortedList     ' contributors value list
    ''' <summary>
    ''' m_bndDescList maps background ID to description, and m_groupValueList maps group description
    ''' to group ID.
    ''' </summary>
    Public m_bndDescList As New System.Collections.SortedList               ' boundary description hashtable
    Public m_groupValueList As New System.Collections.SortedList       ' group value list
    ''' <summary>
    ''' Group IDs applied on the source side. Compared with lbGroupsSources to find groups just
    ''' selected or deselected.
    ''' </summary>
    Public m_htselectedGroup As New Hashtable         ' keeps track of selected group
    Public m_htselectedDomainGroup As New Hashtable         ' keeps track of selected domain group
    ''' <summary>
    ''' Source IDs, stored as both key and value, of the sources selected in lbContributors.
    ''' </summary>
    Public m_htselectedContributors As New Hashtable         ' keeps track of selected contributors
    Public m_htselectedDomainContributors As New Hashtable         ' keeps track of selected domain contributors
    ''' <summary>
    ''' The Clear All flags are set around their loops. While set, the list handlers empty their
    ''' selection records instead of applying group locks.
    ''' </summary>
    Public m_bClearAllSources As Boolean = False                                ' flag showing that all sources are being cleared
    Public m_bClearAllGroups As Boolean = False                                 ' flag showing that all groups are being cleared
    ''' <summary>
    ''' True while lbGroupsSource_SelectedIndexChanged runs, so its own changes to lbContributors
    ''' and cboBndSource skip the group checks.
    ''' </summary>
    Public m_bGroupClicked As Boolean = False                                  ' flag showing that a group is being selected
    Public m_bClearAllDomainSources As Boolean = False                      ' flag showing that all sources are being cleared
    Public m_bClearAllDomainGroups As Boolean = False                        ' flag showing that all groups are being cleared
    ''' <summary>
    ''' Domain counterpart, set while lbGroupsDomain_SelectedIndexChanged runs.
    ''' </summary>
    Public m_bGroupDomainClicked As Boolean = False                         ' flag showing that a group from domian is being selected
    Public m_lGroupBoundaryCount As Long = 0                                            ' get a boundary composite number before a source is selected
    ''' <summary>
    ''' Group ID mapped to background description, for the group that set cboBndSource. A second
    ''' group carrying a background is refused while an entry exists.
    ''' </summary>
    Public m_htBoundaryFromGroup As New Hashtable         ' keeps track of source related smulation boundary condition for contributors
    Public m_htBoundaryDomainFromGroup As New Hashtable         ' keeps track of source related smulation boundary condition for domain
    ''' <summary>
    ''' Keys are group IDs from m_groupValueList. Each value is a SortedList whose keys are source
    ''' IDs found in m_sourceDescList or background IDs found in m_bndDescList.
    ''' </summary>
    Public m_groupSourceIDRef As New System.Collections.SortedList ' matches user selected group with source ID
    ''' <summary>
    ''' Stays True unless btnOK_Click completes. Cancel, and an OK that fails validation, leave it
    ''' True.
    ''' </summary>
    Public m_bCancel As Boolean = True       ' flag

#Region " Windows Form Designer generated code "

    ''' <summary>
    ''' Saved settings are loaded right after InitializeComponent, so they replace the designer
    ''' defaults before the form is shown.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()


        'Add any initialization after the InitializeComponent() call

        PopulateFromXML()

        ' Set again after loading, so a newly built dialog reads as cancelled until OK completes.
        m_bCancel = True
    End Sub

#End Region

    '******************************************************************************************************
    '   Procedure Information
    '
    '   SubName:    frmSelectSources_FormClosing
    '
    '   Functional Group:
    '
    '   Calling Procedures:
    '
    '   Called Procedures:
    '
    '   Passed Parameters:
    '
    '   Functional Description:
    '
    '   Date Created:               08/30/2007
    '
    '   Date Last Revised:
    '
    '******************************************************************************************************
    Private Sub frmSelectSources_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing

    End Sub 'frmSelectSources_FormClosing

    '******************************************************************************************************
    '   Procedure Information
    '
    '   SubName:    frmSelectSources_Load
    '
    '   Functional Group:
    '
    '   Calling Procedures:
    '
    '   Called Procedures:
    '
    '   Passed Parameters:
    '
    '   Functional Description:     'Initializes the dialog box values
    '
    '   Date Created:               08/30/2007
    '
    '   Date Last Revised:
    '
    '******************************************************************************************************
    Private Sub frmSelectSources_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Setting index 0 raises cboSlicesSources_SelectedIndexChanged, which fills
        ' cboSlicesDomain. It also raises cboBndSource_SelectedIndexChanged, which sets
        ' txtBoundary and chkRange. In the designer list, item 0 of cboBndSource is "None". Any
        ' exception here, such as from an empty list, is ignored.
        Try
            cboSlicesSources.SelectedIndex = 0
            cboBndSource.SelectedIndex = 0
        Catch ex As Exception
        End Try

    End Sub ' frmSelectSources_Load

    '******************************************************************************************************
    '   Procedure Information
    '
    '   SubName:    btnOK_Click
    '
    '   Functional Group:
    '
    '   Calling Procedures:
    '
    '   Called Procedures:
    '
    '   Passed Parameters:
    '
    '   Functional Description:     'This subroutine gets the deposition source, the deposition domain,
    ' the number for top contributors as input. This will be defaulted to top five values for the deposition.
    ' This form will be opened from the menu item or tool item but it will be modal.
    ' The user will select the radio button for top five values and a drop down listing of number of
    '   s. As the user chooses the number of slices and either or radio button, additional
    ' list boxes will be displayed to add and remove list items. The user can change the display
    ' mode, number of the sources for the value slice cbo drop down, add or subtract to the contributators
    ' and use the selected values display and scroll the value axis in chart properties.
    '   Date Created:               08/30/2007
    '
    '   Date Last Revised:
    '
    '******************************************************************************************************
    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        ' Writes each dialog setting to the MiviBex config node, then sets m_bCancel to False and
        ' hides the form. Settings are written one at a time, so an exception part way leaves the
        ' earlier ones saved, m_bCancel True and the dialog open.
        Dim sTemp As String
        Try
            ' Only the list for the chosen mode must have a selection: lbContributors when
            ' radContributors is checked, otherwise lbDomain. Returning here keeps the dialog open
            ' and m_bCancel True.
            If radContributors.Checked = True Then
                If lbContributors.SelectedItems.Count = 0 Then
                    MsgBox("Select at least one contributor for plotting.", , Me.Text)
                    Exit Sub 'nothing selected
                End If
            Else
                If lbDomain.SelectedItems.Count = 0 Then
                    MsgBox("Select at least one source as domain for plotting.", , Me.Text)
                    Exit Sub 'nothing selected
                End If
            End If
            'Header
            ApConfig.apProgMgr.SetFunctionParam(ApConfig.configNodeName(""), "MiviBex", "Header", txtChartTitle.Text, "")
            ' Check boxes are stored as "1" or "0", the two values PopulateFromXML reads back.
            If chkMap.Checked = True Then
                sTemp = "1"
            Else
                sTemp = "0"
            End If
            ApConfig.apProgMgr.SetFunctionParam(ApConfig.configNodeName(""), "MiviBex", "VisualizeMap", sTemp, "")
            If chkChart.Checked = True Then
                sTemp = "1"
            Else
                sTemp = "0"
            End If
            ApConfig.apProgMgr.SetFunctionParam(ApConfig.configNodeName(""), "MiviBex", "PlotChart", sTemp, "")
            If radUpdateAllLegend.Checked = True Then
                ApConfig.apProgMgr.SetFunctionParam(ApConfig.configNodeName(""), "MiviBex", "UpdateLegend", "1", "")
            Else
                ApConfig.apProgMgr.SetFunctionParam(ApConfig.configNodeName(""), "MiviBex", "UpdateLegend", "0", "")
            End If

            'ClassificationMethod option
            ApConfig.apProgMgr.SetFunctionParam(ApConfig.configNodeName(""), "MiviBex", _
                                                                "ClassificationMethod", cboClassMethod.Text, "")

            'BreakCount
            ApConfig.apProgMgr.SetFunctionParam(ApConfig.configNodeName(""), "MiviBex", _
                                                                "BreakCount", cboClasses.Text, "")

            ' StartColor option
            sTemp = btnColor1.BackColor.R & "," & btnColor1.BackColor.G & "," & btnColor1.BackColor.B
            ' Colours are stored as decimal "R,G,B", e.g. "255,0,0" for Red, the form
            ' PopulateFromXML parses.
            ApConfig.apProgMgr.SetFunctionParam(ApConfig.configNodeName(""), "MiviBex", _
                                                                "StartColor", sTemp, "")

            ' middle Color option
            sTemp = btnColor3.BackColor.R & "," & btnColor3.BackColor.G & "," & btnColor3.BackColor.B
            ' btnColor3 is saved as the middle colour and btnColor2 as the end colour, matching
            ' PopulateFromXML.
            ApConfig.apProgMgr.SetFunctionParam(ApConfig.configNodeName(""), "MiviBex", _
                                                                "MiddleColor", sTemp, "")

            'EndColor option
            sTemp = btnColor2.BackColor.R & "," & btnColor2.BackColor.G & "," & btnColor2.BackColor.B
            ApConfig.apProgMgr.SetFunctionParam(ApConfig.configNodeName(""), "MiviBex", _
                                                                "EndColor", sTemp, "")


            ' The checked state is saved even while chkRange is disabled for a "None" background.
            If chkRange.Checked Then
                ApConfig.apProgMgr.SetFunctionParam(ApConfig.configNodeName(""), "MiviBex", _
                                                                "DisplayBackgroundRange", "1", "")

            Else
                ApConfig.apProgMgr.SetFunctionParam(ApConfig.configNodeName(""), "MiviBex", _
                                                        "DisplayBackgroundRange", "0", "")

            End If
            ' Stored as "Percent" or "Value". PopulateFromXML reads "Value" back as radTotal.
            If radPct.Checked Then
                ApConfig.apProgMgr.SetFunctionParam(ApConfig.configNodeName(""), "MiviBex", _
                                                        "DisplayValueAs", "Percent", "")

            Else
                ApConfig.apProgMgr.SetFunctionParam(ApConfig.configNodeName(""), "MiviBex", _
                                                        "DisplayValueAs", "Value", "")

            End If

            'process complete
            m_bCancel = False
            ' Hidden rather than closed, so the form and its selections stay available to the
            ' caller along with m_bCancel, now False.
            Me.Hide()
        Catch ex As Exception
        End Try
    End Sub ' btnOK_Click

    '******************************************************************************************************
    '   Procedure Information
    '
    '   SubName:    btnCancel_Click
    '
    '   Functional Group:
    '
    '   Calling Procedures:
    '
    '   Called Procedures:
    '
    '   Passed Parameters:
    '
    '   Functional Description:     'Clears the form variable and closes the dialog.
    '
    '   Date Created:               08/30/2007
    '
    '   Date Last Revised:
    '
    '******************************************************************************************************
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ApConfigIXDEZO.frmSelectSources = Nothing
        Me.Close()
    End Sub ' btnCancel_Click

    '******************************************************************************************************
    '   Procedure Information
    '
    '   SubName:    btnSelAll_Click
    '
    '   Functional Group:
    '
    '   Calling Procedures:
    '
    '   Called Procedures:
    '
    '   Passed Parameters:
    '
    '   Functional Description:     'Selects all values in the domain listbox.
    '
    '   Date Created:               08/30/2007
    '
    '   Date Last Revised:
    '
    '******************************************************************************************************
    Private Sub btnSelAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSelAllDomain.Click
        ' Each SetSelected raises lbDomain_SelectedIndexChanged, so selecting all runs the group
        ' checks once per item.
        Dim lIndex As Long    ' a counter
        Try
            With Me.lbDomain
                ' Get all the items
                For lIndex = 0 To .Items.Count - 1
                    ' Select each item in the list
                    .SetSelected(lIndex, True)
                Next lIndex
            End With
        Catch ex As Exception
        End Try
    End Sub ' btnSelAll_Click

    '******************************************************************************************************
    '   Procedure Information
    '
    '   SubName:    btnClearAll_Click
    '
    '   Functional Group:
    '
    '   Calling Procedures:
    '
    '   Called Procedures:
    '
    '   Passed Parameters:
    '
    '   Functional Description:     'Clears all values in the domain listbox
    '
    '   Date Created:               08/30/2007
    '
    '   Date Last Revised:
    '
    '******************************************************************************************************
    Private Sub btnClearAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClearAllDomain.Click
        Dim lIndex As Long    ' a loop counter
        Try
            ' While this flag is set, lbDomain_SelectedIndexChanged empties
            ' m_htselectedDomainContributors instead of refusing to unselect group members. The
            ' domain groups are cleared too, so the group selection matches the emptied source
            ' list.
            m_bClearAllDomainSources = True
            ' Clear all items in the listbox
            With Me.lbDomain
                For lIndex = 0 To .Items.Count - 1
                    ' Clear each item in the list
                    .SetSelected(lIndex, False)
                Next lIndex
            End With
            'clear the group settings too
            With Me.lbGroupsDomain
                For lIndex = 0 To .Items.Count - 1
                    ' Clear each item in the list
                    .SetSelected(lIndex, False)
                Next lIndex
            End With
            m_bClearAllDomainSources = False
        Catch ex As Exception
        End Try
    End Sub ' btnClearAll_Click

    '******************************************************************************************************
    '   Procedure Information
    '
    '   SubName:    btnHelp_Click
    '
    '   Functional Group:
    '
    '   Calling Procedures:
    '
    '   Called Procedures:
    '
    '   Passed Parameters:
    '
    '   Functional Description:     'Displays the help file
    '
    '   Date Created:               08/30/2007
    '
    '   Date Last Revised:
    '
    '******************************************************************************************************
    Private Sub btnHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnHelp.Click

        'open the help file
        ApConfig.apProgMgr.pUtils.OpenHelpFile(0, ApConfigG.getAppPath() & ApConfig.helpFileName, "Display Deposition")

    End Sub ' btnHelp_Click

    ''' <summary>
    ''' Clicking the top-N combo switches the source mode to top contributors.
    ''' </summary>
    Private Sub cboSlices_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboSlicesSources.Click
        'set the slicenumber
        radSlice.Checked = True
    End Sub

    Private Sub btnSelAllSource_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSelAllSource.Click
        Dim lIndex As Long    ' a counter
        Try
            With Me.lbContributors
                ' Get all the items
                For lIndex = 0 To .Items.Count - 1
                    ' Select each item in the list
                    .SetSelected(lIndex, True)
                Next lIndex
            End With
        Catch ex As Exception
        End Try
    End Sub

    Private Sub btnClearAllSource_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClearAllSource.Click
        Dim lIndex As Long    ' a loop counter
        Try
            ' Same as the domain Clear All: the group lock is bypassed, and the source groups are
            ' cleared along with the sources.
            m_bClearAllSources = True
            ' Clear all items in the listbox
            With Me.lbContributors
                For lIndex = 0 To .Items.Count - 1
                    ' Clear each item in the list
                    .SetSelected(lIndex, False)
                Next lIndex
            End With
            'clear the group settings too
            With Me.lbGroupsSources
                For lIndex = 0 To .Items.Count - 1
                    ' Clear each item in the list
                    .SetSelected(lIndex, False)
                Next lIndex
            End With
            m_bClearAllSources = False
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Moves the selected contributors to the top of the list in their existing order and keeps
    ''' them selected. Example: A, B, C, D with B and D selected becomes B, D, A, C with the first
    ''' two selected. Clearing and re-adding items raises lbContributors_SelectedIndexChanged on
    ''' each change.
    ''' </summary>
    Private Sub btnUpSource_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUpSource.Click
        Dim aryNotSelect As New ArrayList
        Dim aryIsSelected As New ArrayList
        Dim lIndex As Long
        Try
            'empty list box
            'load all and keep track of selected ones
            For lIndex = 0 To Me.lbContributors.Items.Count - 1
                If Me.lbContributors.SelectedIndices.Contains(lIndex) Then
                    'add the item to the isselected list
                    aryIsSelected.Add(Me.lbContributors.Items.Item(lIndex))
                Else
                    'add the item to the notselected list
                    aryNotSelect.Add(Me.lbContributors.Items.Item(lIndex))
                End If
            Next
            'now clear the listbox
            Me.lbContributors.Items.Clear()
            'fill in the listbox with selected ones first and then the not selected ones
            'selected ones must be selected
            For lIndex = 0 To aryIsSelected.Count - 1
                Me.lbContributors.Items.Add(aryIsSelected.Item(lIndex))
                ' Items are added one at a time, so index lIndex is the item just added.
                Me.lbContributors.SetSelected(lIndex, True)
            Next
            For lIndex = 0 To aryNotSelect.Count - 1
                Me.lbContributors.Items.Add(aryNotSelect.Item(lIndex))
            Next
            'refresh the listbox
            Me.lbContributors.Refresh()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Same reordering for lbDomain, which raises lbDomain_SelectedIndexChanged on each change.
    ''' </summary>
    Private Sub btnUpDomain_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUpDomain.Click
        Dim aryNotSelect As New ArrayList
        Dim aryIsSelected As New ArrayList
        Dim lIndex As Long
        Try
            'empty list box
            'load all and keep track of selected ones
            For lIndex = 0 To Me.lbDomain.Items.Count - 1
                If Me.lbDomain.SelectedIndices.Contains(lIndex) Then
                    'add the item to the isselected list
                    aryIsSelected.Add(Me.lbDomain.Items.Item(lIndex))
                Else
                    'add the item to the notselected list
                    aryNotSelect.Add(Me.lbDomain.Items.Item(lIndex))
                End If
            Next
            'now clear the listbox
            Me.lbDomain.Items.Clear()
            'fill in the listbox with selected ones first and then the not selected ones
            'selected ones must be selected
            For lIndex = 0 To aryIsSelected.Count - 1
                Me.lbDomain.Items.Add(aryIsSelected.Item(lIndex))
                Me.lbDomain.SetSelected(lIndex, True)
            Next
            For lIndex = 0 To aryNotSelect.Count - 1
                Me.lbDomain.Items.Add(aryNotSelect.Item(lIndex))
            Next
            'refresh the listbox
            Me.lbDomain.Refresh()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Keeps the source background consistent with the selected groups. If a selected group carries
    ''' a different background from the one just chosen, the choice is put back and the user is told
    ''' to unselect the group. Setting Text raises this handler again with the restored value.
    ''' </summary>
    Private Sub cboBndSource_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboBndSource.SelectedIndexChanged
        Dim sBndDesc As String
        Dim sGroupDesc As String
        Dim lBndValue As Long
        Dim lGroupValue As Long
        Dim lIndex As Long
        Dim oSourceIdList As Collections.SortedList
        Dim sArrayList As New ArrayList
        Try
            ' Skipped while groups are cleared or applied, because
            ' lbGroupsSource_SelectedIndexChanged sets the background itself at those times.
            If m_bClearAllSources = False And m_bClearAllGroups = False And m_bGroupClicked = False Then
                'check if the selected source group has a boundary condition different than the current one
                For lIndex = 0 To Me.lbGroupsSources.SelectedItems.Count - 1
                    sGroupDesc = Me.lbGroupsSources.SelectedItems(lIndex)
                    lGroupValue = Me.m_groupValueList.Item(sGroupDesc)
                    'get bnd ID list
                    oSourceIdList = Me.m_groupSourceIDRef.Item(lGroupValue)
                    'loop through
                    For Each lBndValue In oSourceIdList.Keys
                        If Me.m_bndDescList.ContainsKey(lBndValue) Then
                            sBndDesc = Me.m_bndDescList.Item(lBndValue)
                            If sBndDesc <> Me.cboBndSource.Text Then
                                Me.cboBndSource.Text = sBndDesc
                                Call MsgBox("You need to unselect the domain group " & sGroupDesc & _
                                      " to clear the source boundary condition as well.", , "Display Deposition")
                            End If
                        End If
                    Next
                Next
            End If
            'check if the selected domain group has a boundary condition different than the current one
            For lIndex = 0 To Me.lbGroupsDomain.SelectedItems.Count - 1
                sGroupDesc = Me.lbGroupsDomain.SelectedItems(lIndex)
                lGroupValue = Me.m_groupValueList.Item(sGroupDesc)
                'get bnd ID list
                oSourceIdList = Me.m_groupSourceIDRef.Item(lGroupValue)
                'loop through
                For Each lBndValue In oSourceIdList.Keys
                    If Me.m_bndDescList.ContainsKey(lBndValue) Then
                        sBndDesc = Me.m_bndDescList.Item(lBndValue)
                        If sBndDesc <> Me.cboBndSource.Text Then
                            Me.cboBndSource.Text = sBndDesc
                            Call MsgBox("You need to unselect the domain group " & sGroupDesc & _
                                   " to switch the background.", , "Display Deposition")
                        End If
                    End If
                Next
            Next
            'update the domain boundary
            Me.txtBoundary.Text = cboBndSource.Text
            If Me.txtBoundary.Text = "None" Then
                Me.chkRange.Enabled = False
            Else
                Me.chkRange.Enabled = True
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Records selected sources in m_htselectedContributors, keyed and valued by source ID. A
    ''' member of a selected source group cannot be unselected on its own.
    ''' </summary>
    Private Sub lbContributors_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lbContributors.SelectedIndexChanged
        Dim lIndex As Long
        Dim sSourceValue As String
        Dim lSourceCount As Long
        Dim lGroupCount As Long
        Dim sGroupValue As String
        Dim lGroupValue As Long
        Dim lSourceValue As Long
        Dim bNoRemove As Boolean
        Dim oSourceIdList As SortedList
        Try
            ' Contributor selections are mirrored into lbDomain, so the domain selection stays a
            ' superset of the contributor selection.
            For lIndex = 0 To Me.lbContributors.SelectedItems.Count - 1
                'add the same selection in the lbDomain
                Me.lbDomain.SelectedIndices.Add(Me.lbDomain.Items.IndexOf(Me.lbContributors.SelectedItems(lIndex)))
            Next
            For lIndex = 0 To Me.lbContributors.SelectedItems.Count - 1
                'check if value is already chosen
                sSourceValue = Me.lbContributors.SelectedItems(lIndex)
                lSourceCount = Me.m_sourceValueList.Item(sSourceValue)
                ' An empty result is taken as "not yet recorded", the membership test used by all
                ' the handlers.
                If "" & ApConfigG.HashtableGetValue(Me.m_htselectedContributors, lSourceCount, Nothing, True) = "" Then
                    Call ApConfigG.HashtableAddValue(Me.m_htselectedContributors, lSourceCount, lSourceCount, True)
                End If
            Next
            'does not change when group selection is already selected
            If m_bClearAllSources = False And m_bClearAllGroups = False And m_bGroupClicked = False Then
                bNoRemove = True
                If Me.m_htselectedGroup.Count > 0 Then
                    'possible two seletions one from list source and from group
                    For lIndex = 0 To Me.lbContributors.Items.Count - 1
                        bNoRemove = True
                        If Not Me.lbContributors.SelectedIndices.Contains(lIndex) Then
                            sSourceValue = Me.lbContributors.Items(lIndex)
                            lSourceValue = Me.m_sourceValueList.Item(sSourceValue)
                            If "" & ApConfigG.HashtableGetValue(Me.m_htselectedContributors, lSourceValue, Nothing, True) <> "" Then
                                'check if group is selected and the source is part of it
                                For lGroupCount = 0 To Me.lbGroupsSources.SelectedItems.Count - 1
                                    'look for source in group
                                    sGroupValue = Me.lbGroupsSources.SelectedItems(lGroupCount)
                                    lGroupValue = Me.m_groupValueList.Item(sGroupValue)
                                    'find the respective list
                                    oSourceIdList = Me.m_groupSourceIDRef.Item(lGroupValue)
                                    If oSourceIdList.ContainsKey(lSourceValue) Then
                                        bNoRemove = False
                                        Call MsgBox("You need to unselect the group " & sGroupValue & " to unselect " & sSourceValue & ".", , "Display Deposition")
                                        Exit For
                                    End If
                                Next
                            End If
                            'if it is not in the selected group then it can be unselected
                            If bNoRemove = True Then
                                'remove from the array list
                                Call Me.m_htselectedContributors.Remove(lSourceValue)
                            Else
                                'select the source
                                Me.lbContributors.SelectedIndices.Add(lIndex)
                            End If
                        End If
                    Next
                End If
            Else
                'reset the selected list
                Me.m_htselectedContributors = New Hashtable
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Domain counterpart of lbContributors_SelectedIndexChanged, using
    ''' m_htselectedDomainContributors, m_htselectedDomainGroup and lbGroupsDomain.
    ''' </summary>
    Private Sub lbDomain_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lbDomain.SelectedIndexChanged
        Dim lIndex As Long
        Dim sSourceValue As String
        Dim lSourceCount As Long
        Dim lGroupCount As Long
        Dim sGroupValue As String
        Dim lGroupValue As Long
        Dim lSourceValue As Long
        Dim bNoRemove As Boolean
        Dim oSourceIdList As SortedList
        Try
            ' Because every selected contributor is re-added here, a domain entry that is also a
            ' selected contributor cannot be unselected from the domain list.
            For lIndex = 0 To Me.lbContributors.SelectedItems.Count - 1
                'add the same selection in the lbDomain
                Me.lbDomain.SelectedIndices.Add(Me.lbDomain.Items.IndexOf(Me.lbContributors.SelectedItems(lIndex)))
            Next
            For lIndex = 0 To Me.lbDomain.SelectedItems.Count - 1
                'check if value is already chosen
                sSourceValue = Me.lbDomain.SelectedItems(lIndex)
                lSourceCount = Me.m_sourceValueList.Item(sSourceValue)
                If "" & ApConfigG.HashtableGetValue(Me.m_htselectedDomainContributors, lSourceCount, Nothing, True) = "" Then
                    Call ApConfigG.HashtableAddValue(Me.m_htselectedDomainContributors, lSourceCount, lSourceCount, True)
                End If
            Next
            'does not change when group selection is already selected
            If m_bClearAllDomainSources = False And m_bClearAllDomainGroups = False And m_bGroupDomainClicked = False Then
                bNoRemove = True
                If Me.m_htselectedDomainGroup.Count > 0 Then
                    'possible two seletions one from list source and from group
                    For lIndex = 0 To Me.lbDomain.Items.Count - 1
                        bNoRemove = True
                        If Not Me.lbDomain.SelectedIndices.Contains(lIndex) Then
                            sSourceValue = Me.lbDomain.Items(lIndex)
                            lSourceValue = Me.m_sourceValueList.Item(sSourceValue)
                            If "" & ApConfigG.HashtableGetValue(Me.m_htselectedDomainContributors, lSourceValue, Nothing, True) <> "" Then
                                'check if group is selected and the source is part of it
                                For lGroupCount = 0 To Me.lbGroupsDomain.SelectedItems.Count - 1
                                    'look for source in group
                                    sGroupValue = Me.lbGroupsDomain.SelectedItems(lGroupCount)
                                    lGroupValue = Me.m_groupValueList.Item(sGroupValue)
                                    'find the respective list
                                    oSourceIdList = Me.m_groupSourceIDRef.Item(lGroupValue)
                                    If oSourceIdList.ContainsKey(lSourceValue) Then
                                        bNoRemove = False
                                        Call MsgBox("You need to unselect the group " & sGroupValue & " to unselect " & sSourceValue & ".", , "Display Deposition")
                                        Exit For
                                    End If
                                Next
                            End If
                            'if it is not in the selected group then it can be unselected
                            If bNoRemove = True Then
                                'remove from the array list
                                Call Me.m_htselectedDomainContributors.Remove(lSourceValue)
                            Else
                                'select the source
                                Me.lbDomain.SelectedIndices.Add(lIndex)
                            End If
                        End If
                    Next
                End If
            Else
                'reset the selected list
                Me.m_htselectedDomainContributors = New Hashtable
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Keeps m_htselectedGroup in step with lbGroupsSources and applies each group's members to the
    ''' source side. Groups that are recorded but no longer selected are handled first, so their
    ''' sources and background are released before newly selected groups claim theirs.
    ''' m_bGroupClicked stays True meanwhile, so the changes made here to lbContributors and
    ''' cboBndSource skip their own group checks.
    ''' </summary>
    Private Sub lbGroupsSource_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lbGroupsSources.SelectedIndexChanged
        Dim lGroupCount As Long
        Dim lSourceCount As Long
        Dim lBndCount As Long
        Dim sGroupValue As String
        Dim sSourceValue As String
        Dim sBndValue As String
        Dim oSourceIdList As Collections.SortedList
        Dim aryBndSelect As New ArrayList
        Try
            'check if previously selected groups are already part of the selection
            m_bGroupClicked = True
            'selected or driselected by user, Unselection by user does not trigger this portion
            'check for selected source and remove associated boundary condition
            For lGroupCount = 0 To Me.lbGroupsSources.Items.Count - 1
                ' A group counts as just deselected when it is unselected in the list but still
                ' recorded in m_htselectedGroup.
                If Not Me.lbGroupsSources.SelectedIndices.Contains(lGroupCount) Then
                    sGroupValue = Me.lbGroupsSources.Items.Item(lGroupCount)
                    lSourceCount = Me.m_groupValueList.Item(sGroupValue)
                    'check if the group was already selected
                    If "" & ApConfigG.HashtableGetValue(Me.m_htselectedGroup, lSourceCount, Nothing, True) <> "" Then
                        ' it was so remove all compoenents associate to the value
                        ' remove from selected group list
                        Call Me.m_htselectedGroup.Remove(lSourceCount)
                        'get source ID list
                        oSourceIdList = Me.m_groupSourceIDRef.Item(lSourceCount)
                        'loop through the contributors box
                        For Each lBndCount In oSourceIdList.Keys
                            ' check if the source is part of the contributor list
                            If Me.m_sourceDescList.ContainsKey(lBndCount) Then
                                sSourceValue = Me.m_sourceDescList.Item(lBndCount)
                                'check if it is chosen
                                If Me.lbContributors.SelectedIndices.Contains(Me.lbContributors.Items.IndexOf(sSourceValue)) Then
                                    'remove the selection
                                    Call Me.lbContributors.SelectedIndices.Remove(Me.lbContributors.Items.IndexOf(sSourceValue))
                                End If
                            ElseIf Me.m_bndDescList.ContainsKey(lBndCount) Then
                                sBndValue = Me.m_bndDescList.Item(lBndCount)
                                ' The background goes back to "None" only when it is the one this
                                ' group set, so a background chosen some other way is kept.
                                If "" & ApConfigG.HashtableGetValue(Me.m_htBoundaryFromGroup, lSourceCount, Nothing, True) <> "" _
                                        And Me.cboBndSource.SelectedIndex = Me.cboBndSource.Items.IndexOf(sBndValue) Then
                                    Me.cboBndSource.SelectedIndex = Me.cboBndSource.Items.IndexOf("None")
                                    'clear the remanence
                                    Call Me.m_htBoundaryFromGroup.Remove(lSourceCount)
                                End If
                            End If
                        Next
                    End If
                End If
            Next
            ' htSourceSelect collects the groups refused in this pass. They are deselected after
            ' both loops, so the list is not changed while it is being walked.
            Dim htSourceSelect As New Hashtable
            For lGroupCount = 0 To Me.lbGroupsSources.SelectedItems.Count - 1
                sGroupValue = Me.lbGroupsSources.SelectedItems(lGroupCount)
                'get the group ID
                lSourceCount = Me.m_groupValueList.Item(sGroupValue)
                'check if this value was not already selected
                If "" & ApConfigG.HashtableGetValue(Me.m_htselectedGroup, lSourceCount, Nothing, True) = "" Then
                    'not in the seleted list
                    Call ApConfigG.HashtableAddValue(Me.m_htselectedGroup, lSourceCount, lSourceCount, False)
                    'get ID list
                    oSourceIdList = Me.m_groupSourceIDRef.Item(lSourceCount)
                    'search for source
                    For Each lBndCount In oSourceIdList.Keys
                        'select the associated source in the contributor list
                        If Me.m_sourceDescList.ContainsKey(lBndCount) Then
                            sSourceValue = Me.m_sourceDescList.Item(lBndCount)
                            'select them in the lbContributors
                            'unless it has already been selected before and thus it is not part of the selection
                            If Me.lbContributors.SelectedIndices.Contains(Me.lbContributors.Items.IndexOf(sSourceValue)) Then
                                Call ApConfigG.HashtableAddValue(htSourceSelect, sGroupValue, sGroupValue, True)
                                Exit For
                            Else
                                'not selected so select it
                                Me.lbContributors.SelectedIndices.Add(Me.lbContributors.Items.IndexOf(sSourceValue))
                            End If
                        End If
                    Next
                    'search for boundary condition
                    For Each lBndCount In oSourceIdList.Keys
                        'select the associated source in the contributor list
                        If Me.m_bndDescList.ContainsKey(lBndCount) Then
                            sBndValue = Me.m_bndDescList.Item(lBndCount)
                            ' Only one group may set the source background. When
                            ' m_htBoundaryFromGroup already holds an entry and this group has none
                            ' there, the group is refused.
                            If (Me.m_htBoundaryFromGroup.Count > 0) Then
                                'check if slection is still part of the selection
                                If ("" & ApConfigG.HashtableGetValue(Me.m_htBoundaryFromGroup, lSourceCount, Nothing, True) = "") Then
                                    'it is not part of the selection anymore
                                    Call MsgBox("Background condition is already set as part of a group.", , "Display Deposition")
                                    Call ApConfigG.HashtableAddValue(htSourceSelect, sGroupValue, sGroupValue, True)
                                End If
                            Else
                                ' Setting the index raises cboBndSource_SelectedIndexChanged,
                                ' which copies the background to txtBoundary. Its source-group
                                ' check is skipped because m_bGroupClicked is True.
                                Me.cboBndSource.SelectedIndex = Me.cboBndSource.Items.IndexOf(sBndValue)
                                'add boundary condition to the list to avoid boundary condition duplicate selection
                                Call aryBndSelect.Add(sBndValue)
                                'add resource boundary selection to processed list
                                Call ApConfigG.HashtableAddValue(Me.m_htBoundaryFromGroup, lSourceCount, sBndValue, True)
                            End If
                        End If
                    Next
                End If
            Next
            'reset the selection to what's in the hashtable source select
            For Each sGroupValue In htSourceSelect.Keys
                'select source group selected
                Me.lbGroupsSources.SelectedIndices.Remove(Me.lbGroupsSources.Items.IndexOf(sGroupValue))
            Next
            'select the same in the lbGroupDomain
            For lGroupCount = 0 To Me.lbGroupsSources.SelectedItems.Count - 1
                'add the same selection in the lbDomain
                Me.lbGroupsDomain.SelectedIndices.Add(Me.lbGroupsDomain.Items.IndexOf(Me.lbGroupsSources.SelectedItems(lGroupCount)))
            Next
            m_bGroupClicked = False
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Domain counterpart of lbGroupsSource_SelectedIndexChanged, working on lbDomain,
    ''' m_htselectedDomainGroup and txtBoundary. The domain background is not chosen directly: a
    ''' domain group is accepted only when its background equals the source background in
    ''' cboBndSource.
    ''' </summary>
    Private Sub lbGroupsDomain_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lbGroupsDomain.SelectedIndexChanged
        Dim lGroupCount As Long
        Dim lSourceCount As Long
        Dim lBndCount As Long
        Dim sGroupValue As String
        Dim sSourceValue As String
        Dim sBndValue As String
        Dim oSourceIdList As Collections.SortedList
        Dim aryBndSelect As New ArrayList
        Dim htSourceSelect As Hashtable
        Try
            'check if previously selected groups are already part of the selection
            'selected or driselected by user, Unselection by user does not trigger this portion
            m_bGroupDomainClicked = True
            ' Every selected source group is forced into the domain selection first, so a source
            ' group cannot be dropped from the domain side here.
            For lGroupCount = 0 To Me.lbGroupsSources.SelectedItems.Count - 1
                'add the same selection in the lbDomain
                Me.lbGroupsDomain.SelectedIndices.Add(Me.lbGroupsDomain.Items.IndexOf(Me.lbGroupsSources.SelectedItems(lGroupCount)))
            Next
            'check for selected source and remove associated boundary condition
            For lGroupCount = 0 To Me.lbGroupsDomain.Items.Count - 1
                If Not Me.lbGroupsDomain.SelectedIndices.Contains(lGroupCount) Then
                    sGroupValue = Me.lbGroupsDomain.Items.Item(lGroupCount)
                    lSourceCount = Me.m_groupValueList.Item(sGroupValue)
                    If "" & ApConfigG.HashtableGetValue(Me.m_htselectedDomainGroup, lSourceCount, Nothing, True) <> "" Then
                        'remove from selected group list
                        Call Me.m_htselectedDomainGroup.Remove(lSourceCount)
                        oSourceIdList = Me.m_groupSourceIDRef.Item(lSourceCount)
                        For Each lBndCount In oSourceIdList.Keys
                            'check if the source is part of the contributor list
                            If Me.m_sourceDescList.ContainsKey(lBndCount) Then
                                sSourceValue = Me.m_sourceDescList.Item(lBndCount)
                                If Me.lbDomain.SelectedIndices.Contains(Me.lbDomain.Items.IndexOf(sSourceValue)) Then
                                    Call Me.lbDomain.SelectedIndices.Remove(Me.lbDomain.Items.IndexOf(sSourceValue))
                                End If
                            ElseIf Me.m_bndDescList.ContainsKey(lBndCount) Then
                                sBndValue = Me.m_bndDescList.Item(lBndCount)
                                ' When the released group had set the domain background,
                                ' txtBoundary falls back to the source background.
                                If Me.txtBoundary.Text = sBndValue Then
                                    ' the selected group has same boundary conditions 
                                    Me.txtBoundary.Text = Me.cboBndSource.Text
                                    Call Me.m_htBoundaryDomainFromGroup.Remove(lSourceCount)
                                End If
                            End If
                        Next
                    End If
                End If
            Next

            htSourceSelect = New Hashtable
            For lGroupCount = 0 To Me.lbGroupsDomain.SelectedItems.Count - 1
                sGroupValue = Me.lbGroupsDomain.SelectedItems(lGroupCount)
                'get the group ID
                lSourceCount = Me.m_groupValueList.Item(sGroupValue)
                'check if this value was not already selected
                If "" & ApConfigG.HashtableGetValue(Me.m_htselectedDomainGroup, lSourceCount, Nothing, True) = "" Then
                    'not in the seleted list
                    Call ApConfigG.HashtableAddValue(Me.m_htselectedDomainGroup, lSourceCount, lSourceCount, True)
                    'get ID list
                    oSourceIdList = Me.m_groupSourceIDRef.Item(lSourceCount)
                    'search for valid source associted with the group and select it
                    For Each lBndCount In oSourceIdList.Keys
                        'select the associated source in the contributor list
                        If Me.m_sourceDescList.ContainsKey(lBndCount) Then
                            sSourceValue = Me.m_sourceDescList.Item(lBndCount)
                            'select them in the lbContributors
                            'unless it has already been selected before and thus it is not part of the selection
                            If Me.lbDomain.SelectedIndices.Contains(Me.lbDomain.Items.IndexOf(sSourceValue)) Then
                                Call ApConfigG.HashtableAddValue(htSourceSelect, sGroupValue, sGroupValue, True)
                                Exit For
                            Else
                                'not selected so select it
                                Me.lbDomain.SelectedIndices.Add(Me.lbDomain.Items.IndexOf(sSourceValue))
                            End If
                        End If
                    Next
                    'search for boundary condition
                    For Each lBndCount In oSourceIdList.Keys
                        'select the associated source in the contributor list
                        If Me.m_bndDescList.ContainsKey(lBndCount) Then
                            sBndValue = Me.m_bndDescList.Item(lBndCount)
                            If (Me.m_htBoundaryDomainFromGroup.Count > 0) Then
                                'check if slection is still part of the selection
                                If ("" & ApConfigG.HashtableGetValue(Me.m_htBoundaryDomainFromGroup, lSourceCount, Nothing, True) = "") Then
                                    'it is not part of the selection anymore
                                    Call MsgBox("Domain background condition is already set as part of a group.", , "Display Deposition")
                                    Call ApConfigG.HashtableAddValue(htSourceSelect, sGroupValue, sGroupValue, True)
                                End If
                            Else
                                'check that the sources background is the same as the source boundary condition
                                If Me.cboBndSource.Text <> sBndValue Then
                                    Call MsgBox("The background condition associated to the selected domain group" & vbCrLf & "is not the same as the selected source boundary condition.", , "Display Deposition")
                                    Call ApConfigG.HashtableAddValue(htSourceSelect, sGroupValue, sGroupValue, True)
                                Else
                                    Me.txtBoundary.Text = sBndValue
                                    'add boundary condition to the list to avoid boundary condition duplicate selection
                                    Call aryBndSelect.Add(sBndValue)
                                    'add resource boundary selection to processed list
                                    Call ApConfigG.HashtableAddValue(Me.m_htBoundaryDomainFromGroup, lSourceCount, sBndValue, True)
                                End If
                            End If
                        End If
                    Next
                End If
            Next
            'reset the selection to what's in the hashtable source select
            For Each sGroupValue In htSourceSelect.Keys
                'select source group selected
                Me.lbGroupsDomain.SelectedIndices.Remove(Me.lbGroupsDomain.Items.IndexOf(sGroupValue))
            Next
            ' Cleared here, but a nested run from the deselection loop above has already set it to
            ' False.
            m_bGroupDomainClicked = False
        Catch ex As Exception
        End Try

    End Sub

    Private Sub btnGSelAllSource_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnGSelAllSource.Click
        Dim lIndex As Long    ' a counter
        Try
            With Me.lbGroupsSources
                ' Get all the items
                For lIndex = 0 To .Items.Count - 1
                    ' Select each item in the list
                    .SetSelected(lIndex, True)
                Next lIndex
            End With
        Catch ex As Exception
        End Try
    End Sub

    Private Sub btnGSelAllDomain_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnGSelAllDomain.Click
        Dim lIndex As Long    ' a counter
        Try
            With Me.lbGroupsDomain
                ' Get all the items
                For lIndex = 0 To .Items.Count - 1
                    ' Select each item in the list
                    .SetSelected(lIndex, True)
                Next lIndex
            End With
        Catch ex As Exception
        End Try
    End Sub

    Private Sub btnGClearAllSource_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnGClearAllSource.Click
        Dim lIndex As Long    ' a loop counter
        Try
            ' With this flag set, lbContributors_SelectedIndexChanged skips its group lock while
            ' lbGroupsSource_SelectedIndexChanged releases each group's sources.
            m_bClearAllGroups = True
            ' Clear all items in the listbox
            With Me.lbGroupsSources
                For lIndex = 0 To .Items.Count - 1
                    ' Clear each item in the list
                    .SetSelected(lIndex, False)
                Next lIndex
            End With
            m_bClearAllGroups = False
        Catch ex As Exception
        End Try
    End Sub

    Private Sub btnGClearAllDomain_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnGClearAllDomain.Click
        Dim lIndex As Long    ' a loop counter
        Try
            ' Domain counterpart: lbDomain_SelectedIndexChanged skips its group lock while the
            ' domain groups are released.
            m_bClearAllDomainGroups = True
            ' Clear all items in the listbox
            With Me.lbGroupsDomain
                For lIndex = 0 To .Items.Count - 1
                    ' Clear each item in the list
                    .SetSelected(lIndex, False)
                Next lIndex
            End With
            m_bClearAllDomainGroups = False
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Drops the shared form reference before closing. m_bCancel stays True, and btnCancel also
    ''' carries DialogResult Cancel from the designer.
    ''' </summary>
    Private Sub btnCancel_Click1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        'Set the form vsriable to nothing
        ApConfigIXDEZO.frmSelectSources = Nothing
        Me.Close()
    End Sub

    ''' <summary>
    ''' The domain top-N must not be smaller than the source top-N. The domain combo is rebuilt from
    ''' the source entries at or above the current one and reset to its first entry. Example: source
    ''' "3" leaves "3", "4", "5", with "3" selected.
    ''' </summary>
    Private Sub cboSlicesSources_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboSlicesSources.SelectedIndexChanged
        'cbo slices domain value should not be less than cbo slice source values, in order to have a coherent plotting selection such that (i.e. source of top 5 sources have ID 1,2,3,4 and
        ' domain containing 1,4,5,6 will throw an exception since all the source top 5 ID(s) are not present in domain.
        Dim lIndex As Long
        Dim aryList As ArrayList
        Try
            'build the combo option for slice at the domain cbo
            cboSlicesDomain.Items.Clear()
            aryList = New ArrayList
            'create an array with original domain entries
            For lIndex = 0 To Me.cboSlicesSources.Items.Count - 1
                aryList.Add(Me.cboSlicesSources.Items(lIndex))
            Next
            'now delete the entries that are less compared to the selected item
            For lIndex = 0 To Me.cboSlicesSources.Items.Count - 1
                ' Items and Text are compared as strings. With the single-digit entries "1" to "5"
                ' this gives numeric order, but a two-digit entry such as "10" would sort before
                ' "2".
                If Me.cboSlicesSources.Items(lIndex) < Me.cboSlicesSources.Text Then
                    aryList.RemoveAt(aryList.IndexOf(Me.cboSlicesSources.Items(lIndex)))
                End If
            Next
            'now aupload the cbo-box domain
            For lIndex = 0 To aryList.Count - 1
                Me.cboSlicesDomain.Items.Add(aryList.Item(lIndex))
            Next
            Me.cboSlicesDomain.SelectedIndex = 0
            Me.cboSlicesDomain.Refresh()
        Catch ex As Exception
        End Try
    End Sub

    Private Sub btnColor1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnColor1.Click
        Call SetColor(Me.btnColor1)
    End Sub

    Private Sub btnColor2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnColor2.Click
        Call SetColor(Me.btnColor2)
    End Sub

    Private Sub btnColor3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnColor3.Click
        Call SetColor(Me.btnColor3)
    End Sub

    ''' <summary>
    ''' The dialog opens on the button's current colour and the result is not checked. A cancelled
    ''' dialog keeps the colour it started with, so cancelling leaves the button unchanged.
    ''' </summary>
    Private Sub SetColor(ByVal buttonCtrl As System.Windows.Forms.Button)
        Me.ColorDialog1.Color = buttonCtrl.BackColor
        Me.ColorDialog1.ShowDialog()
        buttonCtrl.BackColor = Me.ColorDialog1.Color
    End Sub

    ''' <summary>
    ''' Loads the saved MiviBex settings into the controls. It runs from the constructor after
    ''' InitializeComponent, so the designer values act as defaults. A flag other than "1" or "0"
    ''' after trimming leaves the designer value. An exception outside the colour blocks skips all
    ''' remaining settings.
    ''' </summary>
    Private Sub PopulateFromXML()
        Dim sArr() As String
        Dim i, j, k As Integer
        Dim iCount As Integer
        Dim color1, color2 As Color

        Dim varTemp As Object

        Try

            Me.txtChartTitle.Text = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName(""), "MiviBex", _
                                                                    "Header", "")

            'Plot chart
            varTemp = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName(""), "MiviBex", _
                                                                    "PlotChart", "")
            If Trim(varTemp) = "1" Then
                Me.chkChart.Checked = True
            ElseIf Trim(varTemp) = "0" Then
                Me.chkChart.Checked = False
            End If

            'VisualizeMap
            varTemp = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName(""), "MiviBex", _
                                                                    "VisualizeMap", "")
            If Trim(varTemp) = "1" Then
                Me.chkMap.Checked = True
            ElseIf Trim(varTemp) = "0" Then
                Me.chkMap.Checked = False
            End If

            'UpdateLegend
            varTemp = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName(""), "MiviBex", _
                                                                "UpdateLegend", "")
            If Trim(varTemp) = "1" Then
                Me.radUpdateAllLegend.Checked = True
            ElseIf Trim(varTemp) = "0" Then
                Me.radDonotUpdate.Checked = True
            End If

            'ClassificationMethod option
            varTemp = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName(""), "MiviBex", _
                                                                "ClassificationMethod", "")
            ' An empty classification falls back to "Natural Breaks (Jenks)", one of the
            ' cboClassMethod entries. Any other text is shown as stored.
            If Trim(CStr(varTemp)) = "" Then
                varTemp = "Natural Breaks (Jenks)"
            End If
            Me.cboClassMethod.Text = varTemp

            'BreakCount
            varTemp = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName(""), "MiviBex", _
                                                                "BreakCount", "")
            ' A non-numeric or non-positive break count keeps the designer value "4". Int drops
            ' the fraction, so "5.7" shows 5. Values above 32 are still shown, since cboClasses
            ' accepts typed text.
            If IsNumeric(varTemp) Then
                If Int(varTemp) > 0 Then
                    Me.cboClasses.Text = Int(varTemp)
                End If
            End If

            ' Each colour has its own Try, so a failure on the start colour does not stop the
            ' middle and end colours from loading.
            Try
                ' Preset to -1 so that any missing or non-numeric component fails the range test
                ' below.
                i = -1
                j = -1
                k = -1
                varTemp = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName(""), "MiviBex", _
                                                                    "StartColor", "")
                iCount = 0
                iCount = ApConfig.apProgMgr.pUtilsSup.StringParser(varTemp, ",", sArr)
                ' The value must split into exactly three parts, the "R,G,B" form btnOK_Click
                ' writes, e.g. "255,0,0".
                If iCount = 3 Then
                    If IsNumeric(sArr(0)) Then i = Int(sArr(0))
                    If IsNumeric(sArr(1)) Then j = Int(sArr(1))
                    If IsNumeric(sArr(2)) Then k = Int(sArr(2))
                End If

                'ColorStart
                If (0 <= i And i <= 255) And (0 <= j And j <= 255) And (0 <= k And k <= 255) Then
                    ' fine, nothing to do
                Else
                    ' Any one component outside 0 to 255 resets all three: "12,300,40" gives
                    ' 0,255,0. This fallback is pure green, not the designer's LimeGreen.
                    i = 0
                    j = 255
                    k = 0
                End If

                color1 = New Color
                Me.btnColor1.BackColor = Color.FromArgb(i, j, k)
            Catch ex As Exception

            End Try
            ' add other color

            Try
                i = -1
                j = -1
                k = -1

                varTemp = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName(""), "MiviBex", _
                                                                    "MiddleColor", "")
                iCount = 0
                iCount = ApConfig.apProgMgr.pUtilsSup.StringParser(varTemp, ",", sArr)
                If iCount = 3 Then
                    If IsNumeric(sArr(0)) Then i = Int(sArr(0))
                    If IsNumeric(sArr(1)) Then j = Int(sArr(1))
                    If IsNumeric(sArr(2)) Then k = Int(sArr(2))
                End If

                'ColorMiddle
                If (0 <= i And i <= 255) And (0 <= j And j <= 255) And (0 <= k And k <= 255) Then
                    ' fine, nothing to do
                Else
                    ' The fallback 255,255,0 matches the designer's Yellow middle colour.
                    i = 255
                    j = 255
                    k = 0
                End If

                color2 = New Color
                ' btnColor3 holds the middle colour and btnColor2 the end colour, the same pairing
                ' btnOK_Click uses.
                Me.btnColor3.BackColor = Color.FromArgb(i, j, k)
            Catch ex As Exception

            End Try


            Try
                i = -1
                j = -1
                k = -1

                varTemp = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName(""), "MiviBex", _
                                                                    "EndColor", "")
                iCount = 0
                iCount = ApConfig.apProgMgr.pUtilsSup.StringParser(varTemp, ",", sArr)
                If iCount = 3 Then
                    If IsNumeric(sArr(0)) Then i = Int(sArr(0))
                    If IsNumeric(sArr(1)) Then j = Int(sArr(1))
                    If IsNumeric(sArr(2)) Then k = Int(sArr(2))
                End If

                'ColorEnd
                If (0 <= i And i <= 255) And (0 <= j And j <= 255) And (0 <= k And k <= 255) Then
                    ' fine, nothing to do
                Else
                    ' The fallback 255,0,0 matches the designer's Red end colour.
                    i = 255
                    j = 0
                    k = 0
                End If
                color2 = New Color  'create a new instance
                Me.btnColor2.BackColor = Color.FromArgb(i, j, k)
            Catch ex As Exception

            End Try

            'DisplayBackgroundRange
            varTemp = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName(""), "MiviBex", _
                                                        "DisplayBackgroundRange", "")
            If Trim(varTemp) = "1" Then
                Me.chkRange.Checked = True
            ElseIf Trim(varTemp) = "0" Then
                Me.chkRange.Checked = False
            End If

            'DisplayerValueAs
            varTemp = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName(""), "MiviBex", _
                                                        "DisplayValueAs", "")
            ' Compared without case or surrounding spaces. "Value" selects radTotal, matching what
            ' btnOK_Click writes.
            If Trim(UCase(varTemp)) = "VALUE" Then
                Me.radTotal.Checked = True
            ElseIf Trim(UCase(varTemp)) = "PERCENT" Then
                Me.radPct.Checked = True
            End If

        Catch ex As Exception
        End Try


    End Sub

End Class
