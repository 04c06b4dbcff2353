''' <summary>
''' The HEP types of the configuration (HEPDataEntry/HEPTypes/HEPType/@Name). The type chosen when
''' a HEP tool is activated drives the tool; the list keeps it until the next choice.
''' </summary>
Public Class frmHEPList

    ''' <summary>
    ''' Set when one HEP tool makes the other the current tool for the type just chosen, so that
    ''' the other does not ask again.
    ''' </summary>
    Public HandedOver As Boolean

    Public Sub New()
        InitializeComponent()
        LoadHEPTypes()
    End Sub

    ''' <summary>
    ''' Fills cboHEP with the configured HEP types in their order and selects the first.
    ''' </summary>
    Private Sub LoadHEPTypes()
        cboHEP.Items.Clear()
        If ApConfig.apProgMgr Is Nothing Then Exit Sub
        Dim nodeTypes As MSXML2.IXMLDOMNode = ApConfig.apProgMgr.GetFunctionParamNode(ApConfig.configNodeName(""), "HEPDataEntry", "HEPTypes")
        If nodeTypes Is Nothing Then Exit Sub
        For i As Integer = 0 To nodeTypes.childNodes.length - 1
            Dim nodeType As MSXML2.IXMLDOMNode = nodeTypes.childNodes.item(i)
            If nodeType.nodeName = "HEPType" AndAlso Not nodeType.attributes.getNamedItem("Name") Is Nothing Then
                cboHEP.Items.Add(nodeType.attributes.getNamedItem("Name").text)
            End If
        Next
        If cboHEP.Items.Count > 0 Then cboHEP.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' Lets the user choose the HEP type (OK or closing keeps the choice), unless the type was
    ''' chosen for the tool that handed over.
    ''' </summary>
    Public Sub ChooseType()
        If HandedOver Then
            HandedOver = False
        ElseIf Not Visible Then
            ShowDialog()
        End If
    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnOK.Click
        Me.Hide()
    End Sub

    ''' <summary>
    ''' Closing only hides the window, so the shared reference keeps a usable list.
    ''' </summary>
    Private Sub frmHEPList_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        If e.CloseReason = CloseReason.UserClosing Then
            e.Cancel = True
            Me.Hide()
        End If
    End Sub

End Class
