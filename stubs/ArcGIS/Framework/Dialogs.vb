' Stand-in for the host's framework dialogs and cursor (ESRI.ArcGIS.Framework): a list dialog
' that lets the user pick one string, the mouse cursor, and the document's file information.
Imports System.Windows.Forms

Namespace ESRI.ArcGIS.Framework

    Partial Public Interface IDocumentInfo2
        Property Path As String
    End Interface

    Partial Public Interface IListDialog
        ReadOnly Property Choice As Integer
        Sub AddString(ByVal item As String)
        Function DoModal(ByVal title As String, ByVal defaultChoice As Integer, ByVal hWnd As Integer) As Boolean
    End Interface

    ''' <summary>A modal window listing the strings; OK returns True and sets Choice.</summary>
    Partial Public Class ListDialog
        Implements IListDialog

        Private ReadOnly m_items As New List(Of String)
        Private m_choice As Integer = -1

        Public ReadOnly Property Choice As Integer Implements IListDialog.Choice
            Get
                Return m_choice
            End Get
        End Property

        Public Sub AddString(ByVal item As String) Implements IListDialog.AddString
            m_items.Add(item)
        End Sub

        ''' <summary>
        ''' hWnd is ignored, so this form is not owned by the host window, unlike the ArcObjects
        ''' list dialog, which uses the handle as its parent.
        ''' </summary>
        Public Function DoModal(ByVal title As String, ByVal defaultChoice As Integer, ByVal hWnd As Integer) As Boolean Implements IListDialog.DoModal
            Using frm As New Form, list As New ListBox, ok As New Button, cancel As New Button
                frm.Text = title
                frm.FormBorderStyle = FormBorderStyle.FixedDialog
                frm.ClientSize = New Drawing.Size(300, 240)
                list.Name = "lstChoices"
                list.SetBounds(8, 8, 284, 192)
                list.Items.AddRange(m_items.ToArray())
                If defaultChoice >= 0 AndAlso defaultChoice < m_items.Count Then list.SelectedIndex = defaultChoice
                ok.Text = "OK"
                ok.DialogResult = DialogResult.OK
                ok.SetBounds(136, 208, 75, 24)
                cancel.Text = "Cancel"
                cancel.DialogResult = DialogResult.Cancel
                cancel.SetBounds(217, 208, 75, 24)
                frm.Controls.AddRange(New Control() {list, ok, cancel})
                frm.AcceptButton = ok
                frm.CancelButton = cancel
                If frm.ShowDialog() <> DialogResult.OK OrElse list.SelectedIndex < 0 Then Return False
                m_choice = list.SelectedIndex
                Return True
            End Using
        End Function
    End Class

    Partial Public Interface IMouseCursor
        Sub SetCursor(ByVal cursor As Object)
    End Interface

    ''' <summary>The host's mouse cursor: the stand-in keeps the last cursor set.</summary>
    Partial Public Class MouseCursor
        Implements IMouseCursor

        Public Shared Property Current As Object

        ''' <summary>
        ''' This only records the cursor in a shared property, and the pointer on screen never
        ''' changes, unlike the ArcObjects mouse cursor.
        ''' </summary>
        Public Sub SetCursor(ByVal cursor As Object) Implements IMouseCursor.SetCursor
            Current = cursor
        End Sub
    End Class

    Partial Public Class MouseCursorClass
        Inherits MouseCursor
    End Class

End Namespace
