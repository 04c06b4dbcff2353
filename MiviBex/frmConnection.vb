''' <summary>
''' Asks for the OLE DB connection string when the configuration gives none.
''' </summary>
Public Class frmConnection

    ''' <summary>
    ''' Stays True unless OK is pressed with a connection string, so closing the dialog any other
    ''' way reads as cancelled.
    ''' </summary>
    Public m_cancel As Boolean = True

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        If Trim(cboConnString.Text) = "" Then
            MsgBox("Enter the connection string to the database.", MsgBoxStyle.OkOnly, Me.Text)
            Exit Sub
        End If
        m_cancel = False
        Me.Hide()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        m_cancel = True
        Me.Hide()
    End Sub

End Class
