<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmDSSExport
    Inherits System.Windows.Forms.Form

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblFile = New System.Windows.Forms.Label
        Me.txtDSSFile = New System.Windows.Forms.TextBox
        Me.btnBrowse = New System.Windows.Forms.Button
        Me.lblType = New System.Windows.Forms.Label
        Me.cboTSType = New System.Windows.Forms.ComboBox
        Me.lblIntervalCaption = New System.Windows.Forms.Label
        Me.lblTimeInterval = New System.Windows.Forms.Label
        Me.lblDataSourceCaption = New System.Windows.Forms.Label
        Me.lblDataSource = New System.Windows.Forms.Label
        Me.lblDataTypeCaption = New System.Windows.Forms.Label
        Me.lblDataType = New System.Windows.Forms.Label
        Me.lblsDTypeCaption = New System.Windows.Forms.Label
        Me.lblsDType = New System.Windows.Forms.Label
        Me.lblUnitsCaption = New System.Windows.Forms.Label
        Me.lblUnits = New System.Windows.Forms.Label
        Me.lblStart = New System.Windows.Forms.Label
        Me.cboStartDate = New System.Windows.Forms.ComboBox
        Me.lblEnd = New System.Windows.Forms.Label
        Me.cboEndDate = New System.Windows.Forms.ComboBox
        Me.btnOK = New System.Windows.Forms.Button
        Me.btnCancel = New System.Windows.Forms.Button
        Me.SuspendLayout()
        Me.lblFile.Location = New System.Drawing.Point(12, 15)
        Me.lblFile.Name = "lblFile"
        Me.lblFile.Size = New System.Drawing.Size(130, 13)
        Me.lblFile.Text = "DSS file:"
        Me.txtDSSFile.Location = New System.Drawing.Point(150, 12)
        Me.txtDSSFile.Name = "txtDSSFile"
        Me.txtDSSFile.Size = New System.Drawing.Size(330, 21)
        Me.btnBrowse.Location = New System.Drawing.Point(485, 12)
        Me.btnBrowse.Name = "btnBrowse"
        Me.btnBrowse.Size = New System.Drawing.Size(30, 21)
        Me.btnBrowse.Text = "..."
        Me.lblType.Location = New System.Drawing.Point(12, 43)
        Me.lblType.Name = "lblType"
        Me.lblType.Size = New System.Drawing.Size(130, 13)
        Me.lblType.Text = "Time series type:"
        Me.cboTSType.Location = New System.Drawing.Point(150, 40)
        Me.cboTSType.Name = "cboTSType"
        Me.cboTSType.Size = New System.Drawing.Size(365, 21)
        Me.cboTSType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.lblIntervalCaption.Location = New System.Drawing.Point(12, 71)
        Me.lblIntervalCaption.Name = "lblIntervalCaption"
        Me.lblIntervalCaption.Size = New System.Drawing.Size(130, 13)
        Me.lblIntervalCaption.Text = "Time interval (E part):"
        Me.lblTimeInterval.Location = New System.Drawing.Point(150, 68)
        Me.lblTimeInterval.Name = "lblTimeInterval"
        Me.lblTimeInterval.Size = New System.Drawing.Size(365, 21)
        Me.lblTimeInterval.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblDataSourceCaption.Location = New System.Drawing.Point(12, 99)
        Me.lblDataSourceCaption.Name = "lblDataSourceCaption"
        Me.lblDataSourceCaption.Size = New System.Drawing.Size(130, 13)
        Me.lblDataSourceCaption.Text = "Data source (F part):"
        Me.lblDataSource.Location = New System.Drawing.Point(150, 96)
        Me.lblDataSource.Name = "lblDataSource"
        Me.lblDataSource.Size = New System.Drawing.Size(365, 21)
        Me.lblDataSource.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblDataTypeCaption.Location = New System.Drawing.Point(12, 127)
        Me.lblDataTypeCaption.Name = "lblDataTypeCaption"
        Me.lblDataTypeCaption.Size = New System.Drawing.Size(130, 13)
        Me.lblDataTypeCaption.Text = "Data type:"
        Me.lblDataType.Location = New System.Drawing.Point(150, 124)
        Me.lblDataType.Name = "lblDataType"
        Me.lblDataType.Size = New System.Drawing.Size(365, 21)
        Me.lblDataType.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblsDTypeCaption.Location = New System.Drawing.Point(12, 155)
        Me.lblsDTypeCaption.Name = "lblsDTypeCaption"
        Me.lblsDTypeCaption.Size = New System.Drawing.Size(130, 13)
        Me.lblsDTypeCaption.Text = "DSS data type:"
        Me.lblsDType.Location = New System.Drawing.Point(150, 152)
        Me.lblsDType.Name = "lblsDType"
        Me.lblsDType.Size = New System.Drawing.Size(365, 21)
        Me.lblsDType.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblUnitsCaption.Location = New System.Drawing.Point(12, 183)
        Me.lblUnitsCaption.Name = "lblUnitsCaption"
        Me.lblUnitsCaption.Size = New System.Drawing.Size(130, 13)
        Me.lblUnitsCaption.Text = "Units:"
        Me.lblUnits.Location = New System.Drawing.Point(150, 180)
        Me.lblUnits.Name = "lblUnits"
        Me.lblUnits.Size = New System.Drawing.Size(365, 21)
        Me.lblUnits.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblStart.Location = New System.Drawing.Point(12, 211)
        Me.lblStart.Name = "lblStart"
        Me.lblStart.Size = New System.Drawing.Size(130, 13)
        Me.lblStart.Text = "Start time:"
        Me.cboStartDate.Location = New System.Drawing.Point(150, 208)
        Me.cboStartDate.Name = "cboStartDate"
        Me.cboStartDate.Size = New System.Drawing.Size(365, 21)
        Me.lblEnd.Location = New System.Drawing.Point(12, 239)
        Me.lblEnd.Name = "lblEnd"
        Me.lblEnd.Size = New System.Drawing.Size(130, 13)
        Me.lblEnd.Text = "End time:"
        Me.cboEndDate.Location = New System.Drawing.Point(150, 236)
        Me.cboEndDate.Name = "cboEndDate"
        Me.cboEndDate.Size = New System.Drawing.Size(365, 21)
        Me.btnOK.Location = New System.Drawing.Point(340, 272)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(75, 23)
        Me.btnOK.Text = "OK"
        Me.btnCancel.Location = New System.Drawing.Point(440, 272)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.AcceptButton = Me.btnOK
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(530, 309)
        Me.Controls.Add(Me.lblFile)
        Me.Controls.Add(Me.txtDSSFile)
        Me.Controls.Add(Me.btnBrowse)
        Me.Controls.Add(Me.lblType)
        Me.Controls.Add(Me.cboTSType)
        Me.Controls.Add(Me.lblIntervalCaption)
        Me.Controls.Add(Me.lblTimeInterval)
        Me.Controls.Add(Me.lblDataSourceCaption)
        Me.Controls.Add(Me.lblDataSource)
        Me.Controls.Add(Me.lblDataTypeCaption)
        Me.Controls.Add(Me.lblDataType)
        Me.Controls.Add(Me.lblsDTypeCaption)
        Me.Controls.Add(Me.lblsDType)
        Me.Controls.Add(Me.lblUnitsCaption)
        Me.Controls.Add(Me.lblUnits)
        Me.Controls.Add(Me.lblStart)
        Me.Controls.Add(Me.cboStartDate)
        Me.Controls.Add(Me.lblEnd)
        Me.Controls.Add(Me.cboEndDate)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.btnCancel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmDSSExport"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Export to DSS"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblFile As System.Windows.Forms.Label
    Friend WithEvents txtDSSFile As System.Windows.Forms.TextBox
    Friend WithEvents btnBrowse As System.Windows.Forms.Button
    Friend WithEvents lblType As System.Windows.Forms.Label
    Friend WithEvents cboTSType As System.Windows.Forms.ComboBox
    Friend WithEvents lblIntervalCaption As System.Windows.Forms.Label
    Friend WithEvents lblTimeInterval As System.Windows.Forms.Label
    Friend WithEvents lblDataSourceCaption As System.Windows.Forms.Label
    Friend WithEvents lblDataSource As System.Windows.Forms.Label
    Friend WithEvents lblDataTypeCaption As System.Windows.Forms.Label
    Friend WithEvents lblDataType As System.Windows.Forms.Label
    Friend WithEvents lblsDTypeCaption As System.Windows.Forms.Label
    Friend WithEvents lblsDType As System.Windows.Forms.Label
    Friend WithEvents lblUnitsCaption As System.Windows.Forms.Label
    Friend WithEvents lblUnits As System.Windows.Forms.Label
    Friend WithEvents lblStart As System.Windows.Forms.Label
    Friend WithEvents cboStartDate As System.Windows.Forms.ComboBox
    Friend WithEvents lblEnd As System.Windows.Forms.Label
    Friend WithEvents cboEndDate As System.Windows.Forms.ComboBox
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
End Class
