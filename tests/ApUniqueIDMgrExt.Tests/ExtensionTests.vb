''' <summary>The unique-ID extension as the host registers it.</summary>
Public Class ExtensionTests

    <Fact>
    Public Sub UniqueIDMgrRegistersAsEditorExtension()
        Dim host As New ArcMapHost.Host()
        Assert.Contains(GetType(ApUniqueIDMgrExt.UniqueIDMgr), ArcMapHost.Host.Registered("EditorExtensions"))
    End Sub

End Class
