''' <summary>
''' The MiviBex command as the host finds it: registered as an ArcMap command, created by ProgID
''' and started with the host's application.
''' </summary>
Public Class HostTests

    <Fact>
    Public Sub StudyAreaIntersectRegistersAndStartsWithTheApplication()
        Dim host As New Host()
        Assert.Contains(GetType(MiviBex.StudyAreaIntersect), Host.Registered("MxCommands"))

        Dim item = host.Application.Document.CommandBars.Find("MiviBex.StudyAreaIntersect")
        Assert.Equal("Intersect Study Area", item.Caption)
    End Sub

End Class
