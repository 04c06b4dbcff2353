' Stand-in for ESRI.APWR.ArcHydroGPTools.ApConfigGP as the MODFLOW tools call it besides the
' common members: a derived feature class output parameter, and an output value that takes the
' properties of the input it is derived from.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing

Namespace ESRI.APWR.ArcHydroGPTools

    Partial Public Class ApConfigGP

        ''' <summary>A derived output parameter whose value is a feature layer (filled by the tool's Validate).</summary>
        Public Shared Function GetGPParameterDerivedFeatureTypeClass(ByVal paramName As String, ByVal displayName As String) As IGPParameterEdit
            Dim p As IGPParameterEdit = New GPParameterClass()
            p.DataType = New GPFeatureLayerTypeClass()
            p.Value = New GPFeatureLayerClass()
            p.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
            p.DisplayName = displayName
            p.Name = paramName
            p.ParameterType = esriGPParameterType.esriGPParameterTypeDerived
            Return p
        End Function

        ''' <summary>Makes the output value describe the dataset of the input value it is derived
        ''' from (the same catalog path, in the output's own data type).</summary>
        Public Shared Sub UpdateOutputProperties(ByVal envMgr As IGPEnvironmentManager, ByVal inValue As IGPValue, ByRef outValue As IGPValue)
            If inValue Is Nothing Then Return
            If outValue Is Nothing Then
                outValue = CType(CType(inValue, IClone).Clone(), IGPValue)
            Else
                outValue.SetAsText(inValue.GetAsText())
            End If
        End Sub

    End Class

End Namespace
