' Shows a two-column grid of attribute names and values, one row per field in m_apFields, and
' fills each value from state the caller puts in the shared fields before the form loads. That
' state is the selected, upstream, downstream and line features, an elevation, a hydro ID, the
' object class and its coded-value domains, and the cboHEP text on FRM_HELPLIST. Each row's
' AdditionalParams string chooses where its value comes from and whether the row is read-only.
' Rows backed by a domain are listed in m_comboHash, and clicking one lays a single shared
' drop-down over its value cell. The chosen text is written back on Validating. OK only hides the
' form, so m_attributesTable keeps the edited values.
Option Strict Off
Option Explicit On

Imports Microsoft.VisualBasic
Imports System
Imports System.Collections
Imports System.ComponentModel
Imports System.Data
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.ArcMapUI ' Add Arcmap References
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Utility.CATIDs
Imports ESRI.ArcGIS.Utility.Converter
Imports ESRI.ArcGIS.Geoprocessing

Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.APWR.ApHydro

Imports ApUniqueIDMgr

Imports ApFramework9
Imports ApUniqueIDMgrExt


Public Class frmEditAttributes


#Region "Public Properties"
    ''' <summary>
    ''' Each field's AdditionalParams must hold at least three semicolon-separated key=value parts:
    ''' the tag type, the tag name and the read-only flag.
    ''' </summary>
    Public Shared m_apFields As ApFramework9.ApFields
    Public Shared m_map As ESRI.ArcGIS.Carto.IMap
    Public Shared m_upstream As Boolean

    ''' <summary>
    ''' The layer's feature class supplies the workspace and is the table searched for "Max" rows,
    ''' using the fields tagged HYDROCODE and SUBELEMENT_INDEX_CNT.
    ''' </summary>
    Public Shared m_hepApLayer As ApFramework9.ApLayer
    Public Shared m_elevation As Double
    ''' <summary>
    ''' Declared as Object so it can hold either a number or DBNull read from a feature. Because it
    ''' is Shared, a downstream load reuses the value computed by an earlier upstream load.
    ''' </summary>
    Public Shared m_subelementIndexCount As Object
    Public Shared m_selectedFeature As ESRI.ArcGIS.Geodatabase.IFeature
    Public Shared m_hydroID As Long
    Public Shared m_usFeature As ESRI.ArcGIS.Geodatabase.IFeature
    Public Shared m_dsFeature As ESRI.ArcGIS.Geodatabase.IFeature
    Public Shared m_hepLineFeature As ESRI.ArcGIS.Geodatabase.IFeature
    ''' <summary>
    ''' If this class implements IFeatureClass, domains are looked up per subtype through ISubtypes;
    ''' otherwise they come from the field itself.
    ''' </summary>
    Public Shared m_objectClass As ESRI.ArcGIS.Geodatabase.IObjectClass
#End Region

    ''' <summary>
    ''' One drop-down serves every domain row; it is parented to the grid and moved over the clicked
    ''' row's value cell each time.
    ''' </summary>
    Private WithEvents m_combobox As New ComboBox
    Private m_gpUtilities As ESRI.ArcGIS.Geoprocessing.GPUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass()
    Public m_attributesTable As System.Data.DataTable
    Private WithEvents m_dataSet As System.Data.DataSet
    ''' <summary>
    ''' Keys are the grid row indexes that get the drop-down; key and value are the same number.
    ''' </summary>
    Private m_comboHash As New Hashtable

    ''' <summary>
    ''' The row last clicked; Validating writes the drop-down's text back into this row.
    ''' </summary>
    Private m_currRowIndex As Long

    ''' <summary>
    ''' Index of the "SubElementType" row, whose value names the subtype used for domain lookups; it
    ''' stays 0 when no such row exists.
    ''' </summary>
    Private m_subtypeRowNumber As Long


    ''' <summary>
    ''' Any exception is swallowed, so a click never raises an error out of the grid.
    ''' </summary>
    Private Sub dgrdFeatures_CellMouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellMouseEventArgs) Handles dgrdFeatures.CellMouseClick
        Try
            Dim dataGridView As DataGridView = CType(sender, DataGridView)
            m_currRowIndex = dataGridView.CurrentRow.Index

            ' Uses the current cell's row, so a click in either column opens the list.
            If m_comboHash.Contains(dgrdFeatures.CurrentCell.RowIndex) Then
                Dim populated As Boolean = PopulateComboBox(dataGridView.CurrentRow.Index)
                If populated = True Then
                    m_combobox.Visible = True
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Looks up the coded-value domain for the field named in column 0, fills the list with its
    ''' names, places the list over column 1 and writes the first name into the cell. It returns
    ''' True even when the field has no coded-value domain, and the list then keeps its previous
    ''' items.
    ''' </summary>
    Private Function PopulateComboBox(ByVal rowIndex As Long) As Boolean
        Try
            Dim dgrdRow As DataGridViewRow = dgrdFeatures.Rows.Item(rowIndex)
            Dim pCodedValueDomain As ESRI.ArcGIS.Geodatabase.ICodedValueDomain
            If TypeOf m_objectClass Is ESRI.ArcGIS.Geodatabase.IFeatureClass Then
                Dim pSubtypes As ESRI.ArcGIS.Geodatabase.ISubtypes = CType(m_objectClass, ESRI.ArcGIS.Geodatabase.ISubtypes)

                Dim subtypeCode As Long
                Dim subtypeName As String
                ' The subtype text currently in the subtype row is turned into a code, so changing
                ' that row changes which domain the list shows.
                subtypeCode = GDBHelper.ReturnSubTypeCode(pSubtypes, CType(m_attributesTable.Rows.Item(m_subtypeRowNumber)("ATTRIBUTE VALUE"), String), subtypeName)
                ' For a feature class, the list comes from the clicked row's field under the
                ' subtype currently shown in the subtype row.
                pCodedValueDomain = CType(pSubtypes.Domain(subtypeCode, CType(dgrdRow.Cells(0).Value, String)), ESRI.ArcGIS.Geodatabase.ICodedValueDomain)

            Else
                Dim fieldIndex As Long = m_objectClass.Fields.FindField(CType(dgrdRow.Cells(0).Value, String))
                pCodedValueDomain = CType(m_objectClass.Fields.Field(fieldIndex).Domain, ESRI.ArcGIS.Geodatabase.ICodedValueDomain)
            End If


            If Not pCodedValueDomain Is Nothing Then

                m_combobox.Items.Clear()
                ' Only the descriptive names are loaded, not the codes, so the cell receives
                ' description text.
                For i As Integer = 0 To pCodedValueDomain.CodeCount - 1
                    m_combobox.Items.Add(pCodedValueDomain.Name(i))
                Next i
                m_combobox.SelectedIndex = 0
                ' With cutOverflow False the rectangle is the full cell bounds in grid
                ' coordinates, which match the drop-down because the grid is its parent.
                m_combobox.Left = dgrdFeatures.GetCellDisplayRectangle(1, rowIndex, False).Left
                m_combobox.Top = dgrdFeatures.GetCellDisplayRectangle(1, rowIndex, False).Top
                m_combobox.SelectedIndex = 0
                m_combobox.Width = dgrdFeatures.Columns.Item(1).Width

                ' Writing the first entry straight away means that merely clicking a domain row
                ' resets its value to the domain's first name.
                dgrdRow.Cells(1).Value = m_combobox.Text

            End If

            Return True
        Catch ex As Exception
            ' On failure the click handler leaves the drop-down hidden.
            Return False
        End Try
    End Function



    Private Sub frmFeaturesToRaster_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim fieldValueRelateCursor As ESRI.ArcGIS.Geodatabase.ICursor
        Dim layerPath As String
        Dim readOnlyFlag As String

        Try
            Dim pFeatureLayer As ESRI.ArcGIS.Carto.IFeatureLayer = CType(m_hepApLayer.pLayer, ESRI.ArcGIS.Carto.IFeatureLayer)
            Dim pFeatureClass As ESRI.ArcGIS.Geodatabase.IFeatureClass = pFeatureLayer.FeatureClass

            Dim pDataset As ESRI.ArcGIS.Geodatabase.IDataset = CType(pFeatureClass, ESRI.ArcGIS.Geodatabase.IDataset)
            Dim pFeatWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspace = pDataset.Workspace
            Dim pWorkspaceDomains As ESRI.ArcGIS.Geodatabase.IWorkspaceDomains2 = CType(pFeatWorkspace, ESRI.ArcGIS.Geodatabase.IWorkspaceDomains2)

            ' The table is placed in a named DataSet so a DataView can be built from it by the
            ' name "HEPRows" after the loop.
            m_dataSet = New System.Data.DataSet("FormDataSet")

            m_attributesTable = New System.Data.DataTable("HEPRows")
            m_attributesTable.Columns.Add("ATTRIBUTE NAME")
            m_attributesTable.Columns.Add("ATTRIBUTE VALUE")

            m_dataSet.Tables.Add(m_attributesTable)

            Dim layerFieldsHash As New System.Collections.Hashtable()
            Dim rowIndex As Integer

            ' rowIndex counts rows, so table row i, grid row i and the key i in both hashes all
            ' refer to the same field.
            For Each hepField As ApFramework9.ApField In m_apFields
                Dim dataRow As DataRow = m_attributesTable.NewRow()
                dataRow("ATTRIBUTE NAME") = hepField.Name
                layerPath = hepField.AdditionalParams


                ' Only the text after the first '=' is used and the keys are ignored. For example
                ' "a=Selection;b=ELEV;c=True" gives tag type Selection, tag name ELEV and
                ' read-only "True". Too few parts raises an exception, which the outer handler
                ' reports, and the remaining fields are not loaded.
                Dim keyValueArray() As String = layerPath.Split(";"c)
                Dim tagTypeArray() As String = keyValueArray(0).Split("="c)
                Dim tagType As String = tagTypeArray(1)

                Dim tagNameArray() As String = keyValueArray(1).Split("="c)
                Dim tagName As String = tagNameArray(1)


                ' Copies the value of the selected feature's field named by the tag name; a
                ' missing field leaves the cell empty.
                If tagType = "Selection" Then

                    If Not m_selectedFeature Is Nothing Then

                        Dim fieldIndex As Long = m_selectedFeature.Fields.FindField(tagName)
                        If fieldIndex <> -1 Then
                            dataRow("ATTRIBUTE VALUE") = m_selectedFeature.Value(fieldIndex)
                        End If

                        'Delete the value if the Shapes Don't Match
                        If hepField.TagName = "JUNCTIONID" Then
                            ' A JUNCTIONID value is replaced by the text "Null" unless the
                            ' selected feature is a point, and a HYDROEDGEID value unless it is a
                            ' polyline.
                            If m_selectedFeature.Shape.GeometryType <> ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint Then
                                dataRow("ATTRIBUTE VALUE") = "Null"
                            End If
                        End If

                        'Delete the value if the Shapes Don't Match
                        If hepField.TagName = "HYDROEDGEID" Then
                            If m_selectedFeature.Shape.GeometryType <> ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolyline Then
                                dataRow("ATTRIBUTE VALUE") = "Null"
                            End If
                        End If

                    End If


                ElseIf tagType = "SubElementType" Then
                    dataRow("ATTRIBUTE VALUE") = ApConfigLANVANEX.FRM_HELPLIST.cboHEP.Text
                    ' Remembered for later PointType rows and for PopulateComboBox, so this field
                    ' must come before any PointType field in m_apFields.
                    m_subtypeRowNumber = rowIndex
                ElseIf tagType = "PointType" Then

                    ' For PIPE and BARREL the text depends on m_upstream, and WEIR gets fixed
                    ' text; these rows get no drop-down. Every other type becomes a drop-down row.
                    If StrComp(ApConfigLANVANEX.FRM_HELPLIST.cboHEP.Text, "PIPE", vbTextCompare) = 0 Or StrComp(ApConfigLANVANEX.FRM_HELPLIST.cboHEP.Text, "BARREL", vbTextCompare) = 0 Then
                        If m_upstream = True Then
                            dataRow("ATTRIBUTE VALUE") = "Upstream Invert of Culvert"
                        Else
                            dataRow("ATTRIBUTE VALUE") = "Downstream Invert of Culvert"
                        End If
                    ElseIf StrComp(ApConfigLANVANEX.FRM_HELPLIST.cboHEP.Text, "WEIR", vbTextCompare) = 0 Then
                        dataRow("ATTRIBUTE VALUE") = "Weir Crest"
                    Else
                        m_comboHash.Add(rowIndex, rowIndex)
                        If StrComp(ApConfigLANVANEX.FRM_HELPLIST.cboHEP.Text, "GENERAL POINTS", vbTextCompare) = 0 Then
                            dataRow("ATTRIBUTE VALUE") = "Top of Road"
                        ElseIf TypeOf m_objectClass Is ESRI.ArcGIS.Geodatabase.IFeatureClass Then

                            Dim pSubtypes As ESRI.ArcGIS.Geodatabase.ISubtypes = CType(m_objectClass, ESRI.ArcGIS.Geodatabase.ISubtypes)

                            Dim subtypeCode As Long
                            Dim subtypeName As String
                            ' Reads the subtype row that was already added earlier in this same
                            ' loop.
                            subtypeCode = GDBHelper.ReturnSubTypeCode(pSubtypes, CType(m_attributesTable.Rows.Item(m_subtypeRowNumber)("ATTRIBUTE VALUE"), String), subtypeName)
                            Dim pCodedValueDomain As ESRI.ArcGIS.Geodatabase.ICodedValueDomain = CType(pSubtypes.Domain(subtypeCode, hepField.Name), ESRI.ArcGIS.Geodatabase.ICodedValueDomain)
                            dataRow("ATTRIBUTE VALUE") = pCodedValueDomain.Name(0)

                        End If
                    End If
                ElseIf tagType = "Max" Then

                    ' Computes the next sub-element index: it finds the layer's features with the
                    ' selected feature's HYDROCODE, sorted by SUBELEMENT_INDEX_CNT in descending
                    ' order, and adds one to the first value. Existing values 1, 2 and 3 give 4,
                    ' and no match gives 1.
                    Dim pHydroCodeApField As ApFramework9.ApField = m_hepApLayer.Fields.GetApFieldByTagName("HYDROCODE")
                    Dim pSubElementIndexCntApField As ApFramework9.ApField = m_hepApLayer.Fields.GetApFieldByTagName("SUBELEMENT_INDEX_CNT")

                    Dim pValue As Object
                    pValue = m_selectedFeature.Value(m_selectedFeature.Fields.FindField(pHydroCodeApField.Name))
                    If Not IsDBNull(pValue) Then
                        If m_upstream = True Then
                            Dim pTableSort As ESRI.ArcGIS.Geodatabase.ITableSort

                            pTableSort = New ESRI.ArcGIS.Geodatabase.TableSortClass
                            pTableSort.Fields = pSubElementIndexCntApField.Name
                            pTableSort.Ascending(pSubElementIndexCntApField.Name) = False

                            Dim pQueryFilter As ESRI.ArcGIS.Geodatabase.IQueryFilter = New ESRI.ArcGIS.Geodatabase.QueryFilterClass
                            ' Doubling apostrophes keeps a code containing ' a valid quoted
                            ' literal in the where clause.
                            pQueryFilter.WhereClause = pHydroCodeApField.Name & " = '" & CStr(pValue).Replace("'", "''") & "'"
                            pTableSort.QueryFilter = pQueryFilter

                            With pTableSort
                                .Table = pFeatureClass
                                .Sort(Nothing)
                                ' Rows returns a cursor in sorted order, so the first row holds
                                ' the highest count.
                                fieldValueRelateCursor = .Rows
                            End With

                            Dim pRow As ESRI.ArcGIS.Geodatabase.IFeature = CType(fieldValueRelateCursor.NextRow(), ESRI.ArcGIS.Geodatabase.IFeature)
                            If Not pRow Is Nothing Then
                                m_subelementIndexCount = pRow.Value(pRow.Fields.FindField(pSubElementIndexCntApField.Name))
                                If Not IsDBNull(m_subelementIndexCount) Then
                                    m_subelementIndexCount = m_subelementIndexCount + 1
                                End If
                            Else
                                m_subelementIndexCount = 1
                            End If
                            ' Set to Nothing after release so the Finally block does not release
                            ' the same cursor again.
                            Marshal.ReleaseComObject(fieldValueRelateCursor)
                            fieldValueRelateCursor = Nothing
                        End If
                        If Not IsDBNull(m_subelementIndexCount) Then
                            dataRow("ATTRIBUTE VALUE") = m_subelementIndexCount
                        End If

                    End If
                ElseIf tagType = "RawDEM" Then
                    dataRow("ATTRIBUTE VALUE") = m_elevation
                ElseIf tagType = "HydroID" Then
                    dataRow("ATTRIBUTE VALUE") = m_hydroID

                ElseIf tagType = "Domain" Then

                    ' Shows the first name of the coded-value domain on the field named by the tag
                    ' name. The row is marked for the drop-down whether or not a domain exists.
                    Dim intFieldIndex As Long = m_objectClass.Fields.FindField(tagName)
                    Dim pCodedValueDomain As ESRI.ArcGIS.Geodatabase.ICodedValueDomain = CType(m_objectClass.Fields.Field(intFieldIndex).Domain, ESRI.ArcGIS.Geodatabase.ICodedValueDomain)
                    If Not pCodedValueDomain Is Nothing Then

                        dataRow("ATTRIBUTE VALUE") = pCodedValueDomain.Name(0)

                    End If

                    m_comboHash.Add(rowIndex, rowIndex)

                ElseIf tagType = "USHEP" Or tagType = "HEP" Then
                    If Not m_usFeature Is Nothing Then
                        Dim intFieldIndex As Long = m_usFeature.Fields.FindField(tagName)
                        If Not intFieldIndex = -1 Then
                            dataRow("ATTRIBUTE VALUE") = m_usFeature.Value(intFieldIndex)
                        End If
                    End If

                ElseIf tagType = "DSHEP" Then

                    If Not m_dsFeature Is Nothing Then
                        Dim intFieldIndex As Long = m_dsFeature.Fields.FindField(tagName)
                        If Not intFieldIndex = -1 Then
                            dataRow("ATTRIBUTE VALUE") = m_dsFeature.Value(intFieldIndex)
                        End If
                    End If

                ElseIf tagType = "HEPLine" Then
                    If Not m_hepLineFeature Is Nothing Then
                        Dim intFieldIndex As Long = m_hepLineFeature.Fields.FindField(tagName)
                        If Not intFieldIndex = -1 Then
                            dataRow("ATTRIBUTE VALUE") = m_hepLineFeature.Value(intFieldIndex)
                        End If
                    End If

                End If

                Dim keyValueArray2() As String = keyValueArray(2).Split("="c)
                readOnlyFlag = keyValueArray2(1)

                m_attributesTable.Rows.Add(dataRow)
                ' Marks the new row unchanged, so any pending change in the table's row state
                ' comes only from later edits.
                m_attributesTable.AcceptChanges()
                dgrdFeatures.Refresh()

                ' For PointType rows the read-only flag is honoured only for PIPE, BARREL and
                ' WEIR; other point types stay editable because they use the drop-down.
                If readOnlyFlag = "True" Then
                    If tagType = "PointType" Then
                        If StrComp(ApConfigLANVANEX.FRM_HELPLIST.cboHEP.Text, "PIPE", vbTextCompare) = 0 Or StrComp(ApConfigLANVANEX.FRM_HELPLIST.cboHEP.Text, "BARREL", vbTextCompare) = 0 Or StrComp(ApConfigLANVANEX.FRM_HELPLIST.cboHEP.Text, "WEIR", vbTextCompare) = 0 Then
                            layerFieldsHash.Add(rowIndex, True)
                        Else
                            layerFieldsHash.Add(rowIndex, False)
                        End If
                    Else
                        layerFieldsHash.Add(rowIndex, True)
                    End If
                Else
                    layerFieldsHash.Add(rowIndex, False)
                End If

                rowIndex = rowIndex + 1
            Next hepField

            m_combobox.Name = "Field"
            m_combobox.Visible = False
            ' DropDownList restricts the user to the domain's entries.
            m_combobox.DropDownStyle = ComboBoxStyle.DropDownList
            m_combobox.CausesValidation = True
            dgrdFeatures.Controls.Add(m_combobox)

            Dim dataView As DataView = New DataView(m_dataSet.Tables("HEPRows"))
            ' Blocking adds and deletes keeps the grid rows one-to-one with m_apFields.
            dataView.AllowDelete = False
            dataView.AllowNew = False

            dgrdFeatures.DataSource = dataView
            dgrdFeatures.Columns("ATTRIBUTE NAME").Width = 250
            dgrdFeatures.Columns("ATTRIBUTE VALUE").Width = 250

            ' Flags are applied after binding because the grid has no rows before DataSource is
            ' set. The Boolean goes through String and back via CBool.
            For rowIdx As Integer = 0 To layerFieldsHash.Count - 1
                readOnlyFlag = CType(layerFieldsHash(rowIdx), String)
                dgrdFeatures.Rows(rowIdx).ReadOnly = CBool(readOnlyFlag)
                If CBool(readOnlyFlag) Then dgrdFeatures.Rows(rowIdx).Cells(1).Style.BackColor = Color.LightGray
            Next rowIdx

            ' Focuses the last row's value cell and sizes the grid at 30 pixels per row, with the
            ' form 125 pixels taller. For example, 8 fields give a 240-pixel grid and a 365-pixel
            ' form.
            dgrdFeatures.CurrentCell = dgrdFeatures.Rows(rowIndex - 1).Cells(1)
            dgrdFeatures.Height = rowIndex * 30
            Me.Height = dgrdFeatures.Height + 125
        Catch ex As Exception
            ' Rows added before the failure stay in the grid.
            MsgBox(ex.ToString)
        Finally
            ' Releases the cursor when an exception occurred between opening it and its normal
            ' release.
            If Not fieldValueRelateCursor Is Nothing Then
                Marshal.ReleaseComObject(fieldValueRelateCursor)
                fieldValueRelateCursor = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Clears both form references held in ApConfigLANVANEX before closing.
    ''' </summary>
    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        ApConfigLANVANEX.FRM_HEP_EDITATTRIBUTES = Nothing
        ApConfigLANVANEX.FRM_SUBELEM_EDITATTRIBUTES = Nothing
        Me.Close()
    End Sub

    ''' <summary>
    ''' Hiding rather than closing keeps the instance and its edited m_attributesTable available.
    ''' </summary>
    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnOK.Click
        Me.Hide()


    End Sub

    Private Sub m_combobox_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_combobox.TextChanged
        ' The cell itself is updated in Validating, not here.
        m_combobox.Visible = False
    End Sub


    Private Sub m_combobox_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles m_combobox.Validating

        ' Writes to the row recorded at the last click, not to the current cell.
        Dim dgrdRow As DataGridViewRow = dgrdFeatures.Rows.Item(m_currRowIndex)
        dgrdRow.Cells(1).Value = m_combobox.Text
        m_combobox.Visible = False

    End Sub

    Private Sub dgrdFeatures_Scroll(ByVal sender As Object, ByVal e As System.Windows.Forms.ScrollEventArgs) Handles dgrdFeatures.Scroll
        ' The drop-down is positioned only when shown, so after scrolling it would no longer sit
        ' over its cell.
        m_combobox.Visible = False
    End Sub

    Private Sub btnHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnHelp.Click
        Dim apUsgGens As ApFramework9.ApUtilsGen = ApConfig.apProgMgr.pUtils

        ' Opens the help file from the application path at the "Create HEP" topic.
        apUsgGens.OpenHelpFile(0, ApConfigG.getAppPath() & ApConfig.helpFileName, "Create HEP")
    End Sub


End Class
