<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmHEPList
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblHEP = New System.Windows.Forms.Label
        Me.cboHEP = New System.Windows.Forms.ComboBox
        Me.btnOK = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'lblHEP
        '
        Me.lblHEP.AutoSize = True
        Me.lblHEP.Location = New System.Drawing.Point(12, 15)
        Me.lblHEP.Name = "lblHEP"
        Me.lblHEP.Size = New System.Drawing.Size(57, 13)
        Me.lblHEP.TabIndex = 0
        Me.lblHEP.Text = "HEP Type:"
        '
        'cboHEP
        '
        Me.cboHEP.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboHEP.Location = New System.Drawing.Point(80, 12)
        Me.cboHEP.Name = "cboHEP"
        Me.cboHEP.Size = New System.Drawing.Size(200, 21)
        Me.cboHEP.TabIndex = 1
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(205, 45)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(75, 23)
        Me.btnOK.TabIndex = 2
        Me.btnOK.Text = "OK"
        '
        'frmHEPList
        '
        Me.AcceptButton = Me.btnOK
        Me.ClientSize = New System.Drawing.Size(292, 80)
        Me.Controls.Add(Me.lblHEP)
        Me.Controls.Add(Me.cboHEP)
        Me.Controls.Add(Me.btnOK)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Name = "frmHEPList"
        Me.ShowInTaskbar = False
        Me.TopMost = True
        Me.Text = "HEP List"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblHEP As System.Windows.Forms.Label
    Friend WithEvents cboHEP As System.Windows.Forms.ComboBox
    Friend WithEvents btnOK As System.Windows.Forms.Button
End Class
