<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSinkSelection
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents btnHelp As System.Windows.Forms.Button
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents chkDepth As System.Windows.Forms.CheckBox
    Friend WithEvents chkArea As System.Windows.Forms.CheckBox
    Friend WithEvents chkVolume As System.Windows.Forms.CheckBox
    Friend WithEvents chkDrainageArea As System.Windows.Forms.CheckBox
    Friend WithEvents txtDepth As System.Windows.Forms.TextBox
    Friend WithEvents txtArea As System.Windows.Forms.TextBox
    Friend WithEvents txtVolume As System.Windows.Forms.TextBox
    Friend WithEvents txtDrainageArea As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents chkOverwrite As System.Windows.Forms.CheckBox
    Friend WithEvents tltpDepth As System.Windows.Forms.ToolTip
    Friend WithEvents tltpArea As System.Windows.Forms.ToolTip
    Friend WithEvents tltpVolume As System.Windows.Forms.ToolTip
    Friend WithEvents tltpDrainageArea As System.Windows.Forms.ToolTip

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(frmSinkSelection))
        Me.btnCancel = New System.Windows.Forms.Button
        Me.btnHelp = New System.Windows.Forms.Button
        Me.btnOK = New System.Windows.Forms.Button
        Me.chkDepth = New System.Windows.Forms.CheckBox
        Me.chkArea = New System.Windows.Forms.CheckBox
        Me.chkVolume = New System.Windows.Forms.CheckBox
        Me.chkDrainageArea = New System.Windows.Forms.CheckBox
        Me.txtDepth = New System.Windows.Forms.TextBox
        Me.txtArea = New System.Windows.Forms.TextBox
        Me.txtVolume = New System.Windows.Forms.TextBox
        Me.txtDrainageArea = New System.Windows.Forms.TextBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.chkOverwrite = New System.Windows.Forms.CheckBox
        Me.tltpDepth = New System.Windows.Forms.ToolTip(Me.components)
        Me.tltpArea = New System.Windows.Forms.ToolTip(Me.components)
        Me.tltpVolume = New System.Windows.Forms.ToolTip(Me.components)
        Me.tltpDrainageArea = New System.Windows.Forms.ToolTip(Me.components)
        Me.SuspendLayout()
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(187, 232)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(51, 24)
        Me.btnCancel.TabIndex = 11
        Me.btnCancel.Text = "Cancel"
        '
        'btnHelp
        '
        Me.btnHelp.Location = New System.Drawing.Point(111, 232)
        Me.btnHelp.Name = "btnHelp"
        Me.btnHelp.Size = New System.Drawing.Size(51, 24)
        Me.btnHelp.TabIndex = 10
        Me.btnHelp.Text = "Help"
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(35, 232)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(51, 24)
        Me.btnOK.TabIndex = 9
        Me.btnOK.Text = "OK"
        '
        'chkDepth
        '
        Me.chkDepth.Checked = True
        Me.chkDepth.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkDepth.Location = New System.Drawing.Point(24, 64)
        Me.chkDepth.Name = "chkDepth"
        Me.chkDepth.Size = New System.Drawing.Size(104, 16)
        Me.chkDepth.TabIndex = 16
        Me.chkDepth.Text = "Depth"
        '
        'chkArea
        '
        Me.chkArea.Checked = True
        Me.chkArea.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkArea.Location = New System.Drawing.Point(24, 96)
        Me.chkArea.Name = "chkArea"
        Me.chkArea.Size = New System.Drawing.Size(104, 16)
        Me.chkArea.TabIndex = 17
        Me.chkArea.Text = "Area"
        '
        'chkVolume
        '
        Me.chkVolume.Checked = True
        Me.chkVolume.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkVolume.Location = New System.Drawing.Point(24, 128)
        Me.chkVolume.Name = "chkVolume"
        Me.chkVolume.Size = New System.Drawing.Size(104, 16)
        Me.chkVolume.TabIndex = 18
        Me.chkVolume.Text = "Volume"
        '
        'chkDrainageArea
        '
        Me.chkDrainageArea.Checked = True
        Me.chkDrainageArea.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkDrainageArea.Location = New System.Drawing.Point(24, 160)
        Me.chkDrainageArea.Name = "chkDrainageArea"
        Me.chkDrainageArea.Size = New System.Drawing.Size(96, 16)
        Me.chkDrainageArea.TabIndex = 19
        Me.chkDrainageArea.Text = "Drainage Area"
        '
        'txtDepth
        '
        Me.txtDepth.Location = New System.Drawing.Point(120, 64)
        Me.txtDepth.Name = "txtDepth"
        Me.txtDepth.Size = New System.Drawing.Size(128, 20)
        Me.txtDepth.TabIndex = 20
        Me.txtDepth.Text = ""
        '
        'txtArea
        '
        Me.txtArea.Location = New System.Drawing.Point(120, 96)
        Me.txtArea.Name = "txtArea"
        Me.txtArea.Size = New System.Drawing.Size(128, 20)
        Me.txtArea.TabIndex = 21
        Me.txtArea.Text = ""
        '
        'txtVolume
        '
        Me.txtVolume.Location = New System.Drawing.Point(120, 128)
        Me.txtVolume.Name = "txtVolume"
        Me.txtVolume.Size = New System.Drawing.Size(128, 20)
        Me.txtVolume.TabIndex = 22
        Me.txtVolume.Text = ""
        '
        'txtDrainageArea
        '
        Me.txtDrainageArea.Location = New System.Drawing.Point(120, 160)
        Me.txtDrainageArea.Name = "txtDrainageArea"
        Me.txtDrainageArea.Size = New System.Drawing.Size(128, 20)
        Me.txtDrainageArea.TabIndex = 23
        Me.txtDrainageArea.Text = ""
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(16, 16)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(240, 40)
        Me.Label1.TabIndex = 24
        Me.Label1.Text = "Enter the threshold values for sink parameters. Polygons with values greater than" & _
            " the specified values will be identified as sinks."
        '
        'chkOverwrite
        '
        Me.chkOverwrite.Location = New System.Drawing.Point(24, 192)
        Me.chkOverwrite.Name = "chkOverwrite"
        Me.chkOverwrite.Size = New System.Drawing.Size(152, 16)
        Me.chkOverwrite.TabIndex = 25
        Me.chkOverwrite.Text = "Overwrite existing sinks"
        '
        'frmSinkSelection
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(272, 266)
        Me.Controls.Add(Me.chkOverwrite)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.txtDrainageArea)
        Me.Controls.Add(Me.txtVolume)
        Me.Controls.Add(Me.txtArea)
        Me.Controls.Add(Me.txtDepth)
        Me.Controls.Add(Me.chkDrainageArea)
        Me.Controls.Add(Me.chkVolume)
        Me.Controls.Add(Me.chkArea)
        Me.Controls.Add(Me.chkDepth)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnHelp)
        Me.Controls.Add(Me.btnOK)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmSinkSelection"
        Me.Text = "Sink Selection"
        Me.ResumeLayout(False)

    End Sub

End Class
