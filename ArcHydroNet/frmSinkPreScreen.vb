''' <summary>
''' Dialog for entering an area threshold, in data units, that hides itself only once the entry is
''' numeric.
''' </summary>
Public Class frmSinkPreScreen

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        ' Clears the shared reference to this form before hiding.
        ApConfigHydro.FRM_PRESCREEN = Nothing
        Me.Hide()
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        If Not IsNumeric(txtPreScreenArea.Text) Then
            MsgBox("Enter a numeric value for area threshold in data units")
            Exit Sub
        Else
            Me.Hide()
        End If
    End Sub
End Class
