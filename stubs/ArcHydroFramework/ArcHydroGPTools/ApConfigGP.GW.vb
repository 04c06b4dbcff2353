' Stand-in for ESRI.APWR.ArcHydroGPTools.ApConfigGP as the groundwater part calls it: the base of
' its configuration class and the shared helpers that read layers from a configuration document
' into geoprocessing parameters and values.
Imports System.Collections
Imports ApFramework9
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports MSXML2

Namespace ESRI.APWR.ArcHydroGPTools

    Partial Public Class ApConfigGP

        Protected ReadOnly m_application As IApplication
        Protected ReadOnly m_configFileName As String
        Protected ReadOnly m_createLog As Boolean
        Protected ReadOnly m_logFileHeader As String

        Public Sub New(ByVal pApp As IApplication)
            Me.New(pApp, "", True, "Ap")
        End Sub

        Public Sub New(ByVal pApp As IApplication, ByVal configFileName As String, ByVal createLog As Boolean, ByVal logFileHeader As String)
            m_application = pApp
            m_configFileName = configFileName
            m_createLog = createLog
            m_logFileHeader = logFileHeader
        End Sub

        Public Shared Function CreateAndInsertNode(ByVal parent As IXMLDOMNode, ByVal name As String) As IXMLDOMNode
            Throw New NotImplementedException()
        End Function

        Public Shared Function GetApLayer(ByRef workMgr As ApProgWorkMgr, ByVal configNode As String, ByVal projectName As String, ByVal tagName As String, ByRef datasetName As String) As ApLayer
            Throw New NotImplementedException()
        End Function

        Public Shared Function GPValueFromApLayer(ByVal datasetName As String, ByVal layer As ApLayer, ByVal direction As esriGPParameterDirection) As IGPValue
            Throw New NotImplementedException()
        End Function

        Public Shared Function GetGPParameterFromApLayer(ByVal datasetName As String, ByVal layer As ApLayer, ByVal paramName As String, ByVal direction As esriGPParameterDirection, ByVal paramType As esriGPParameterType) As IGPParameterEdit
            Throw New NotImplementedException()
        End Function

        Public Shared Function GetApLayersByGPValueCollection(ByRef workMgr As ApProgWorkMgr, ByVal configNode As String, ByVal projectName As String, ByVal layers As ApLayers, ByVal values As Hashtable, ByRef message As String) As ApLayers
            Throw New NotImplementedException()
        End Function
    End Class

End Namespace
