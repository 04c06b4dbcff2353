' Stand-in for the host's simple fill symbol as the groundwater HGU colour manager makes it: a new
' fill symbol has an outline (a simple line) whose width the caller sets.
Namespace ESRI.ArcGIS.Display

    Partial Public Class SimpleFillSymbolClass
        Public Sub New()
            Outline = New SimpleLineSymbolClass()
        End Sub
    End Class

End Namespace
