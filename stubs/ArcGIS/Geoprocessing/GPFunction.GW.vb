' Stand-in for the host's geoprocessing function contracts (ESRI.ArcGIS.Geoprocessing): tools,
' tool factories, tool names and their lists, and the environments a factory offers.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase

Namespace ESRI.ArcGIS.Geoprocessing

    Partial Public Interface IGPFunction
        ReadOnly Property Name As String
        ReadOnly Property DisplayName As String
        ReadOnly Property FullName As IName
        ReadOnly Property ParameterInfo As IArray
        ReadOnly Property HelpFile As String
        ReadOnly Property HelpContext As Integer
        ReadOnly Property MetadataFile As String
        ReadOnly Property DialogCLSID As UID
        Function GetRenderer(ByVal pParam As IGPParameter) As Object
        Function IsLicensed() As Boolean
        Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages
        Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages)
    End Interface

    Partial Public Interface IGPFunctionFactory
        ReadOnly Property Name As String
        ReadOnly Property [Alias] As String
        ReadOnly Property CLSID As UID
        Function GetFunction(ByVal Name As String) As IGPFunction
        Function GetFunctionName(ByVal Name As String) As IGPName
        Function GetFunctionNames() As IEnumGPName
        Function GetFunctionEnvironments() As IEnumGPEnvironment
    End Interface

    Partial Public Interface IGPFunctionName
    End Interface

    ''' <summary>The name of a tool: its labels, category and the factory that makes it; opening
    ''' the name asks the factory for the tool.</summary>
    Partial Public Class GPFunctionName
        Implements IGPFunctionName, IGPName

        Public Property Name As String = "" Implements IGPName.Name
        Public Property Category As String = "" Implements IGPName.Category
        Public Property Description As String = "" Implements IGPName.Description
        Public Property DisplayName As String = "" Implements IGPName.DisplayName
        Public Property Factory As IGPFunctionFactory Implements IGPName.Factory

        Public Function Open() As Object Implements IName.Open
            If Factory Is Nothing Then Return Nothing
            Return Factory.GetFunction(Name)
        End Function
    End Class

    Partial Public Class GPFunctionNameClass
        Inherits GPFunctionName
    End Class

    ''' <summary>A list of tool names, filled as an array and read as an enumeration.</summary>
    Partial Public Class EnumGPNameClass
        Inherits ArrayClass
        Implements IEnumGPName

        Private m_pos As Integer

        Public Function [Next]() As IName Implements IEnumGPName.Next
            If m_pos >= Items.Count Then Return Nothing
            m_pos += 1
            Return CType(Items(m_pos - 1), IName)
        End Function

        Public Sub Reset() Implements IEnumGPName.Reset
            m_pos = 0
        End Sub
    End Class

    Partial Public Interface IGPEnvironment
        Property Name As String
        Property DisplayName As String
        Property Category As String
        Property DataType As IGPDataType
        Property Value As IGPValue
        Property Domain As IGPDomain
        Property DisplayOrder As Integer
    End Interface

    ''' <summary>An environment setting: a named value of a data type.</summary>
    Partial Public Class GPEnvironment
        Implements IGPEnvironment

        Public Property Name As String = "" Implements IGPEnvironment.Name
        Public Property DisplayName As String = "" Implements IGPEnvironment.DisplayName
        Public Property Category As String = "" Implements IGPEnvironment.Category
        Public Property DataType As IGPDataType Implements IGPEnvironment.DataType
        Public Property Value As IGPValue Implements IGPEnvironment.Value
        Public Property Domain As IGPDomain Implements IGPEnvironment.Domain
        Public Property DisplayOrder As Integer Implements IGPEnvironment.DisplayOrder
    End Class

    Partial Public Class GPEnvironmentClass
        Inherits GPEnvironment
    End Class

    Partial Public Interface IEnumGPEnvironment
        Function [Next]() As IGPEnvironment
        Sub Reset()
    End Interface

    ''' <summary>A list of environments, filled as an array and read as an enumeration.</summary>
    Partial Public Class EnumGPEnvironmentClass
        Inherits ArrayClass
        Implements IEnumGPEnvironment

        Private m_pos As Integer

        Public Function [Next]() As IGPEnvironment Implements IEnumGPEnvironment.Next
            If m_pos >= Items.Count Then Return Nothing
            m_pos += 1
            Return CType(Items(m_pos - 1), IGPEnvironment)
        End Function

        Public Sub Reset() Implements IEnumGPEnvironment.Reset
            m_pos = 0
        End Sub
    End Class

    Partial Public Interface IGPEnvironmentManager
        Function FindEnvironment(ByVal Name As String) As IGPEnvironment
    End Interface

    ''' <summary>The environments in force for a run: those of the registered factories and the
    ''' host's own, found by name.</summary>
    Partial Public Class GPEnvironmentManagerClass
        Implements IGPEnvironmentManager

        Public ReadOnly Environments As New ArrayClass()

        Public Function FindEnvironment(ByVal Name As String) As IGPEnvironment Implements IGPEnvironmentManager.FindEnvironment
            For i As Integer = 0 To Environments.Count - 1
                Dim env As IGPEnvironment = CType(Environments.Element(i), IGPEnvironment)
                If String.Equals(env.Name, Name, StringComparison.OrdinalIgnoreCase) Then Return env
            Next
            Return Nothing
        End Function
    End Class

End Namespace
