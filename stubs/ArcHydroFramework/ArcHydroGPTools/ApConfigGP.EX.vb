' Stand-in for ESRI.APWR.ArcHydroGPTools.ApConfigGP as the MODFLOW export tools call it: a
' requested field of a layer, by tag.
Imports ApFramework9

Namespace ESRI.APWR.ArcHydroGPTools

    Partial Public Class ApConfigGP

        ''' <summary>A requested field: its tag (also its name until the configuration maps it) and
        ''' how it must exist. The key to add it under (its tag) is handed back.</summary>
        Public Shared Function GetApField(ByVal tagName As String, ByVal mustExist As ApFieldMustExist, ByRef key As String) As ApField
            Dim field As New ApFieldClass()
            field.TagName = tagName
            field.Name = tagName
            field.MustExist = CShort(mustExist)
            key = tagName
            Return field
        End Function
    End Class

End Namespace
