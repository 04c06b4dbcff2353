' Stand-in for the host's COM support namespace (ESRI.ArcGIS.ADF.COMSupport), which a MODFLOW
' tool imports: the class that shuts the host's object system down at the end of a stand-alone run.
Namespace ESRI.ArcGIS.ADF.COMSupport

    Partial Public Class AOUninitialize
    End Class

End Namespace
