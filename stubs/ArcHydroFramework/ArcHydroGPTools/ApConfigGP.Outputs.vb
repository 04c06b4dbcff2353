' Stand-in for ESRI.APWR.ArcHydroGPTools.ApConfigGP: the output layers a tool asks for that do
' not exist yet are made, as the framework makes a configured layer: a feature class of the
' configured shape type (a table for LayerType 0) with the configured fields, or the requested
' fields where the configuration names none; in a feature dataset it takes the dataset's
' spatial reference.
Imports ApFramework9
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Namespace ESRI.APWR.ArcHydroGPTools

    Partial Public Class ApConfigGP

        ''' <summary>Makes the dataset at sPath (its folder and name) for an output layer; Nothing
        ''' when its folder is no workspace or feature dataset.</summary>
        Private Shared Function CreateOutput(ByVal layer As ApLayer, ByVal configured As ApLayer, ByVal sPath As String) As IDataset
            Dim p As String = sPath.Replace("\"c, "/"c)
            Dim cut As Integer = p.LastIndexOf("/"c)
            If cut <= 0 Then Return Nothing
            Dim parent As Object = ESRI.ArcGIS.StandIn.StandInData.OpenDataset(p.Substring(0, cut))
            Dim name As String = p.Substring(cut + 1)
            Dim fds As IFeatureDataset = TryCast(parent, IFeatureDataset)
            Dim ws As IFeatureWorkspace = TryCast(parent, IFeatureWorkspace)
            If fds Is Nothing AndAlso ws Is Nothing Then Return Nothing
            Dim source As ApLayer = If(configured IsNot Nothing AndAlso configured.Fields.Count > 0, configured, layer)
            Dim fields As IFieldsEdit = New FieldsClass()
            fields.AddField(NewField("OBJECTID", esriFieldType.esriFieldTypeOID))
            Dim isTable As Boolean = configured IsNot Nothing AndAlso configured.LayerType = 0
            If Not isTable Then
                Dim shape As IFieldEdit = NewField("Shape", esriFieldType.esriFieldTypeGeometry)
                Dim def As New GeometryDefClass()
                def.GeometryType = If(configured Is Nothing, layer.ShapeType, configured.ShapeType)
                def.HasZ = layer.hasZ = ApHas.hasYes
                def.HasM = layer.hasM = ApHas.hasYes
                If fds IsNot Nothing Then def.SpatialReference = CType(fds, IGeoDataset).SpatialReference
                shape.GeometryDef_2 = def
                fields.AddField(shape)
            End If
            For Each f As ApField In source.Fields
                Dim fe As IFieldEdit = NewField(If(String.IsNullOrEmpty(f.Name), f.TagName, f.Name), f.FieldType)
                If f.FieldType = esriFieldType.esriFieldTypeString Then fe.Length_2 = If(f.Width > 0, f.Width, 50)
                fields.AddField(fe)
            Next
            If isTable Then Return CType(If(fds IsNot Nothing, CType(fds.Workspace, IFeatureWorkspace), ws).CreateTable(name, fields, Nothing, Nothing, ""), IDataset)
            If fds IsNot Nothing Then Return CType(fds.CreateFeatureClass(name, fields, Nothing, Nothing, esriFeatureType.esriFTSimple, "Shape", ""), IDataset)
            Return CType(ws.CreateFeatureClass(name, fields, Nothing, Nothing, esriFeatureType.esriFTSimple, "Shape", ""), IDataset)
        End Function

        Private Shared Function NewField(ByVal name As String, ByVal type As esriFieldType) As IFieldEdit
            Dim f As IFieldEdit = New FieldClass()
            f.Name_2 = name
            f.Type_2 = type
            Return f
        End Function
    End Class

End Namespace
