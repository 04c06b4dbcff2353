' Stand-in for the host's geoprocessing parameters (ESRI.ArcGIS.Geoprocessing): a tool's
' parameter with its name, data type, value, domain, direction and dependencies.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase

Namespace ESRI.ArcGIS.Geoprocessing

    Public Enum esriGPParameterDirection
        esriGPParameterDirectionInput = 1
        esriGPParameterDirectionOutput = 2
    End Enum

    Public Enum esriGPParameterType
        esriGPParameterTypeRequired = 0
        esriGPParameterTypeOptional = 1
        esriGPParameterTypeDerived = 2
    End Enum

    Partial Public Interface IGPParameter
        Property Name As String
        Property DisplayName As String
        Property DataType As IGPDataType
        Property Value As IGPValue
        Property Domain As IGPDomain
        Property Direction As esriGPParameterDirection
        Property ParameterType As esriGPParameterType
        Property Category As String
        Property DisplayOrder As Integer
        Property Enabled As Boolean
        Property Altered As Boolean
        Property ControlCLSID As UID
        ReadOnly Property Dependencies As IArray
    End Interface

    Partial Public Interface IGPParameterEdit
        Inherits IGPParameter
        Sub AddDependency(ByVal dependencyName As String)
    End Interface

    Partial Public Interface IGPParameterEdit3
        Inherits IGPParameterEdit
    End Interface

    ''' <summary>A tool parameter: plain state, set by the tool's ParameterInfo and read by the
    ''' host and by the tool's Validate and Execute.</summary>
    Partial Public Class GPParameter
        Implements IGPParameterEdit3, IClone

        Private ReadOnly m_dependencies As New ArrayClass()

        Public Property Name As String = "" Implements IGPParameter.Name
        Public Property DisplayName As String = "" Implements IGPParameter.DisplayName
        Public Property DataType As IGPDataType Implements IGPParameter.DataType
        Public Property Value As IGPValue Implements IGPParameter.Value
        Public Property Domain As IGPDomain Implements IGPParameter.Domain
        Public Property Direction As esriGPParameterDirection = esriGPParameterDirection.esriGPParameterDirectionInput Implements IGPParameter.Direction
        Public Property ParameterType As esriGPParameterType Implements IGPParameter.ParameterType
        Public Property Category As String = "" Implements IGPParameter.Category
        Public Property DisplayOrder As Integer Implements IGPParameter.DisplayOrder
        Public Property Enabled As Boolean = True Implements IGPParameter.Enabled
        Public Property Altered As Boolean Implements IGPParameter.Altered
        Public Property ControlCLSID As UID Implements IGPParameter.ControlCLSID

        Public ReadOnly Property Dependencies As IArray Implements IGPParameter.Dependencies
            Get
                Return m_dependencies
            End Get
        End Property

        Public Sub AddDependency(ByVal dependencyName As String) Implements IGPParameterEdit.AddDependency
            m_dependencies.Add(dependencyName)
        End Sub

        Public Function Clone() As IClone Implements IClone.Clone
            Dim p As GPParameter = CType(MemberwiseClone(), GPParameter)
            If TypeOf Value Is IClone Then p.Value = CType(CType(Value, IClone).Clone(), IGPValue)
            Return p
        End Function
    End Class

    Partial Public Class GPParameterClass
        Inherits GPParameter
    End Class

End Namespace
