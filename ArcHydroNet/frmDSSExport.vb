Imports ESRI.ArcGIS.Geodatabase

''' <summary>
''' Export to DSS dialog: the DSS file, the time series type (from TSTYPEINFO) whose DSS path
''' parts it shows, and the start and end times among that type's values in TSTABLE.
''' </summary>
Public Class frmDSSExport

    ''' <summary>
    ''' True only after OK passed its checks.
    ''' </summary>
    Public m_bOK As Boolean = False
    ''' <summary>
    ''' TSTypeID of the chosen time series type.
    ''' </summary>
    Public m_tsTypeID As Integer

    ''' <summary>
    ''' The time series table layer; its TSTypeID and TSDateTime fields fill the two date lists each
    ''' time the chosen type changes.
    ''' </summary>
    Private m_tsTable As ApFramework9.ApLayer
    Private m_tsTypeInfo As ApFramework9.ApLayer
    ''' <summary>
    ''' One entry per item of cboTSType: TSTypeID, Variable, Units, TSInterval, DataType, Origin.
    ''' </summary>
    Private m_types As New List(Of String())

    Public Sub New(ByVal tsTable As ApFramework9.ApLayer, ByVal tsTypeInfo As ApFramework9.ApLayer, ByVal defaultFile As String)
        InitializeComponent()
        m_tsTable = tsTable
        m_tsTypeInfo = tsTypeInfo
        txtDSSFile.Text = defaultFile
        ' LoadTypes selects the first type, which raises SelectedIndexChanged and reads m_tsTable,
        ' so both layers must be assigned before this call.
        LoadTypes()
    End Sub

    ''' <summary>
    ''' Lists every time series type as "TSTypeID: Variable" and selects the first.
    ''' </summary>
    Private Sub LoadTypes()
        Dim pTable As ITable = m_tsTypeInfo.pTable
        ' Field indexes are refreshed against the table before the tags are looked up, and a tag
        ' with a negative index leaves its entry empty.
        m_tsTypeInfo.Fields.UpdateFieldsIndex2(pTable)
        Dim tags() As String = {"TSTypeID", "Variable", "Units", "TSInterval", "DataType", "Origin"}
        Dim pCursor As ICursor = pTable.Search(Nothing, False)
        Try
            Dim pRow As IRow = pCursor.NextRow
            While Not pRow Is Nothing
                ' Six strings, in the order of tags, so values(0) is TSTypeID and values(5) is
                ' Origin; m_types and cboTSType grow together, so an item index is also its
                ' m_types index.
                Dim values(tags.Length - 1) As String
                For i As Integer = 0 To tags.Length - 1
                    Dim nField As Integer = m_tsTypeInfo.Fields.GetApFieldByTagName(tags(i)).index
                    If nField >= 0 Then values(i) = "" & pRow.Value(nField) Else values(i) = ""
                Next
                m_types.Add(values)
                cboTSType.Items.Add(values(0) & ": " & values(1))
                pRow = pCursor.NextRow
            End While
        Finally
            ' In a Finally so the cursor is released even when reading a row throws.
            Marshal.ReleaseComObject(pCursor)
        End Try
        ' Setting the index raises SelectedIndexChanged, which fills the labels and dates; with no
        ' types nothing is selected and OK refuses.
        If cboTSType.Items.Count > 0 Then cboTSType.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' Shows the chosen type's path parts and lists the times of its values, earliest first.
    ''' </summary>
    Private Sub cboTSType_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboTSType.SelectedIndexChanged
        If cboTSType.SelectedIndex < 0 Then Exit Sub
        Dim values() As String = m_types(cboTSType.SelectedIndex)
        ' Val reads the leading number, so "12abc" gives 12 and a non-numeric ID gives 0.
        m_tsTypeID = CInt(Val(values(0)))
        lblUnits.Text = values(2)
        lblTimeInterval.Text = DSSInterval(values(3))
        lblDataType.Text = values(4)
        lblsDType.Text = DSSDataType(values(4))
        lblDataSource.Text = values(5)

        ' SortedSet drops repeated times and keeps them ascending, so index 0 is the earliest time
        ' and Count - 1 is the latest.
        Dim times As New SortedSet(Of Date)
        Dim pTable As ITable = m_tsTable.pTable
        m_tsTable.Fields.UpdateFieldsIndex2(pTable)
        Dim nType As Integer = m_tsTable.Fields.GetApFieldByTagName("TSTypeID").index
        Dim nTime As Integer = m_tsTable.Fields.GetApFieldByTagName("TSDateTime").index
        Dim pCursor As ICursor = pTable.Search(Nothing, False)
        Try
            Dim pRow As IRow = pCursor.NextRow
            While Not pRow Is Nothing
                Dim vType As Object = pRow.Value(nType)
                Dim vTime As Object = pRow.Value(nTime)
                ' Rows with a null type or a time that is not a date are skipped; Val compares
                ' numerically, so a stored 3.0 matches type 3.
                If Not IsDBNull(vType) AndAlso Val(vType) = m_tsTypeID AndAlso IsDate(vTime) Then times.Add(CDate(vTime))
                pRow = pCursor.NextRow
            End While
        Finally
            Marshal.ReleaseComObject(pCursor)
        End Try
        cboStartDate.Items.Clear()
        cboEndDate.Items.Clear()
        For Each t As Date In times
            ' CStr formats with the current culture, the same culture IsDate and CDate use when OK
            ' reads the text back.
            cboStartDate.Items.Add(CStr(t))
            cboEndDate.Items.Add(CStr(t))
        Next
        If times.Count > 0 Then
            cboStartDate.SelectedIndex = 0
            cboEndDate.SelectedIndex = times.Count - 1
        End If
    End Sub

    Private Sub btnBrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBrowse.Click
        Using dlg As New SaveFileDialog
            dlg.Filter = "DSS files (*.dss)|*.dss"
            dlg.FileName = txtDSSFile.Text
            ' The text changes only when the user confirms the dialog.
            If dlg.ShowDialog(Me) = DialogResult.OK Then txtDSSFile.Text = dlg.FileName
        End Using
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        If Trim(txtDSSFile.Text) = "" Then
            MsgBox("Specify the DSS file.", MsgBoxStyle.Information, Me.Text)
            Exit Sub
        End If
        If cboTSType.SelectedIndex < 0 Then
            MsgBox("Select a time series type.", MsgBoxStyle.Information, Me.Text)
            Exit Sub
        End If
        ' The combos' text is checked, so the entry shown is what gets validated, whether or not
        ' it came from the list.
        If Not IsDate(cboStartDate.Text) OrElse Not IsDate(cboEndDate.Text) Then
            MsgBox("Please specify a valid start date and time", MsgBoxStyle.Information, Me.Text)
            Exit Sub
        End If
        ' Equal start and end times pass, giving a one-value range.
        If CDate(cboStartDate.Text) > CDate(cboEndDate.Text) Then
            MsgBox("The start time must not be later than the end time.", MsgBoxStyle.Information, Me.Text)
            Exit Sub
        End If
        ' Hiding rather than closing keeps the form and its fields available to the caller after
        ' the dialog returns.
        m_bOK = True
        Me.Hide()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        ' Cancel always leaves m_bOK False, even after an earlier OK.
        m_bOK = False
        Me.Hide()
    End Sub

End Class
