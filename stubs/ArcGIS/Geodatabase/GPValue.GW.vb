' Stand-in for the host's geoprocessing value contracts in ESRI.ArcGIS.Geodatabase: values and
' data types of tool parameters, tool names and their enumerations, and tool messages.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing

Namespace ESRI.ArcGIS.Geodatabase

    Partial Public Interface IGPValue
        ReadOnly Property DataType As IGPDataType
        Function GetAsText() As String
        Function SetAsText(ByVal text As String) As IGPMessage
        Function IsEmpty() As Boolean
        Sub Empty()
    End Interface

    Partial Public Interface IGPDataType
        ReadOnly Property Name As String
        ReadOnly Property DisplayName As String
        ReadOnly Property ControlCLSID As UID
        Function CreateValue(ByVal text As String) As IGPValue
    End Interface

    Partial Public Interface IGPName
        Inherits IName
        Property Name As String
        Property Category As String
        Property Description As String
        Property DisplayName As String
        Property Factory As IGPFunctionFactory
    End Interface

    Partial Public Interface IEnumGPName
        Function [Next]() As IName
        Sub Reset()
    End Interface

    Public Enum esriGPMessageSeverity
        esriGPMessageSeverityInformative = 0
        esriGPMessageSeverityWarning = 1
        esriGPMessageSeverityError = 2
    End Enum

    Public Enum esriGPMessageType
        esriGPMessageTypeInformative = 0
        esriGPMessageTypeProcessDefinition = 1
        esriGPMessageTypeProcessStart = 2
        esriGPMessageTypeProcessStop = 3
        esriGPMessageTypeWarning = 50
        esriGPMessageTypeError = 100
        esriGPMessageTypeEmpty = 101
        esriGPMessageTypeGDBError = 102
        esriGPMessageTypeAbort = 103
    End Enum

    Partial Public Interface IGPMessage
        Property Type As esriGPMessageType
        Property ErrorCode As Integer
        Property Description As String
        Function IsError() As Boolean
        Function IsWarning() As Boolean
        Function IsInformational() As Boolean
    End Interface

    Partial Public Interface IGPMessages
        ReadOnly Property Count As Integer
        ReadOnly Property MaxSeverity As esriGPMessageSeverity
        Function GetMessage(ByVal index As Integer) As IGPMessage
        Sub Add(ByVal message As IGPMessage)
        Sub AddMessage(ByVal message As String)
        Sub AddWarning(ByVal message As String)
        Sub AddError(ByVal errorCode As Integer, ByVal message As String)
        Sub Clear()
        Sub Replace(ByVal index As Integer, ByVal message As IGPMessage)
    End Interface

    ''' <summary>One message: its type, code and text.</summary>
    Partial Public Class GPMessage
        Implements IGPMessage

        Public Property Type As esriGPMessageType = esriGPMessageType.esriGPMessageTypeInformative Implements IGPMessage.Type
        Public Property ErrorCode As Integer Implements IGPMessage.ErrorCode
        Public Property Description As String = "" Implements IGPMessage.Description

        Public Function IsError() As Boolean Implements IGPMessage.IsError
            Return Type = esriGPMessageType.esriGPMessageTypeError OrElse Type = esriGPMessageType.esriGPMessageTypeAbort OrElse Type = esriGPMessageType.esriGPMessageTypeGDBError
        End Function

        Public Function IsWarning() As Boolean Implements IGPMessage.IsWarning
            Return Type = esriGPMessageType.esriGPMessageTypeWarning
        End Function

        Public Function IsInformational() As Boolean Implements IGPMessage.IsInformational
            Return Not IsError() AndAlso Not IsWarning()
        End Function

        Public Overrides Function ToString() As String
            Return Description
        End Function
    End Class

    Partial Public Class GPMessageClass
        Inherits GPMessage
    End Class

    ''' <summary>A list of messages; seen as one message it is an error when any message is one
    ''' (the view that the tools' Validate and Execute take of it).</summary>
    Partial Public Class GPMessages
        Implements IGPMessages, IGPMessage

        Private ReadOnly m_items As New List(Of IGPMessage)

        Public ReadOnly Property Count As Integer Implements IGPMessages.Count
            Get
                Return m_items.Count
            End Get
        End Property

        Public ReadOnly Property MaxSeverity As esriGPMessageSeverity Implements IGPMessages.MaxSeverity
            Get
                Dim sev As esriGPMessageSeverity = esriGPMessageSeverity.esriGPMessageSeverityInformative
                For Each m As IGPMessage In m_items
                    If m.IsError() Then Return esriGPMessageSeverity.esriGPMessageSeverityError
                    If m.IsWarning() Then sev = esriGPMessageSeverity.esriGPMessageSeverityWarning
                Next
                Return sev
            End Get
        End Property

        Public Function GetMessage(ByVal index As Integer) As IGPMessage Implements IGPMessages.GetMessage
            Return m_items(index)
        End Function

        Public Sub Add(ByVal message As IGPMessage) Implements IGPMessages.Add
            m_items.Add(message)
        End Sub

        Private Sub AddOf(ByVal type As esriGPMessageType, ByVal code As Integer, ByVal text As String)
            m_items.Add(New GPMessageClass With {.Type = type, .ErrorCode = code, .Description = If(text, "")})
        End Sub

        Public Sub AddMessage(ByVal message As String) Implements IGPMessages.AddMessage
            AddOf(esriGPMessageType.esriGPMessageTypeInformative, 0, message)
        End Sub

        Public Sub AddWarning(ByVal message As String) Implements IGPMessages.AddWarning
            AddOf(esriGPMessageType.esriGPMessageTypeWarning, 0, message)
        End Sub

        Public Sub AddError(ByVal errorCode As Integer, ByVal message As String) Implements IGPMessages.AddError
            AddOf(esriGPMessageType.esriGPMessageTypeError, errorCode, message)
        End Sub

        Public Sub Clear() Implements IGPMessages.Clear
            m_items.Clear()
        End Sub

        Public Sub Replace(ByVal index As Integer, ByVal message As IGPMessage) Implements IGPMessages.Replace
            While m_items.Count <= index
                m_items.Add(New GPMessageClass())
            End While
            m_items(index) = message
        End Sub

        Private Property Type As esriGPMessageType Implements IGPMessage.Type
            Get
                If MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then Return esriGPMessageType.esriGPMessageTypeError
                If MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityWarning Then Return esriGPMessageType.esriGPMessageTypeWarning
                Return esriGPMessageType.esriGPMessageTypeInformative
            End Get
            Set(ByVal value As esriGPMessageType)
            End Set
        End Property

        Private Property ErrorCode As Integer Implements IGPMessage.ErrorCode
            Get
                For Each m As IGPMessage In m_items
                    If m.IsError() Then Return m.ErrorCode
                Next
                Return 0
            End Get
            Set(ByVal value As Integer)
            End Set
        End Property

        Private Property Description As String Implements IGPMessage.Description
            Get
                Return String.Join(Environment.NewLine, m_items.Select(Function(m) m.Description))
            End Get
            Set(ByVal value As String)
            End Set
        End Property

        Private Function IsError() As Boolean Implements IGPMessage.IsError
            Return MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError
        End Function

        Private Function IsWarning() As Boolean Implements IGPMessage.IsWarning
            Return MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityWarning
        End Function

        Private Function IsInformational() As Boolean Implements IGPMessage.IsInformational
            Return MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityInformative
        End Function
    End Class

    Partial Public Class GPMessagesClass
        Inherits GPMessages
    End Class

End Namespace
