''' <summary>
''' The HEP types of the configuration (HEPDataEntry/HEPTypes/HEPType/@Name). The chosen type
''' drives the HEP tools; the window stays open beside the map while they are used.
''' </summary>
Public Class frmHEPList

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
    ''' Closing only hides the window, so the shared reference keeps a usable list.
    ''' </summary>
    Private Sub frmHEPList_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        If e.CloseReason = CloseReason.UserClosing Then
            e.Cancel = True
            Me.Hide()
        End If
    End Sub

End Class
