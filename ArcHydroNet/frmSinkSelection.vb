''' <summary>
''' Dialog collecting optional depth, area, volume and drainage area limits, each enabled by its
''' checkbox; OK validates only the checked fields and reports success through bCancel, which is
''' read after the form hides.
''' </summary>
Public Class frmSinkSelection
    ' Purpose  : This routine allows the user to input information used
    '            to pre-screen sinks prior to delineation

    Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Starts True, so any close other than a valid OK reads as cancelled; nothing here resets it
    ''' after OK.
    ''' </summary>
    Public bCancel As Boolean = True

    Private Sub btnHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnHelp.Click
        ' Opens the help file at its Sink Selection topic.
        ApConfig.apProgMgr.pUtils.OpenHelpFile(0, ApConfigBasic.getAppPath & ApConfig.helpFileName, "Sink Selection")
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        ApConfigHydro.FRM_SINKLSELECTION = Nothing
        Me.Hide()
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        'Generate error if text entered is not numeric.
        If chkDepth.Checked = True AndAlso Not IsNumeric(txtDepth.Text) Then
            ' Checks stop at the first checked field with non-numeric text; unchecked fields are
            ' never validated.
            MsgBox("Enter a numeric value for depth and try again.")
            Exit Sub

        ElseIf chkArea.Checked = True AndAlso Not IsNumeric(txtArea.Text) Then
            MsgBox("Enter a numeric value for area and try again.")
            Exit Sub

        ElseIf chkVolume.Checked = True AndAlso Not IsNumeric(txtVolume.Text) Then
            MsgBox("Enter a numeric value for volume and try again.")
            Exit Sub

        ElseIf chkDrainageArea.Checked = True AndAlso Not IsNumeric(txtDrainageArea.Text) Then
            MsgBox("Enter a numeric value for drainage area and try again.")
            Exit Sub

        Else
            bCancel = False
            Me.Hide()
        End If
    End Sub

End Class
